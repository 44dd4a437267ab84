/*
 * Holds the parameter names that address lookups match against configuration entry names: the A
 * and PL pairs, their _R counterparts, and ADDR_TYPE.
 */
using CyneVex;
using CalraVia.VC3Util.JSon;
using CalraVia.VC3Util.Configuration;
namespace CalraVia.VC3Util.Command.Util
{
    public static class AddrTypeConstants
    {
        public const string A = "A";
        public const string PL = "PL";
        public const string G = "G";
        public const string A_R = "A_R";
        public const string PL_R = "PL_R";
        public const string AddrType = "ADDR_TYPE";
    }
}

using System.Collections.Generic;
using System.Text.RegularExpressions;
using CyneVex;
using CalraVia.VC3Util.JSon;
using CalraVia.VC3Util;
namespace CalraVia.VC3Util.Command.Util
{
    public static class CmdUtility
    {

        #region CommandUtility methods

        public static bool isValidAID(string aidToCheck)
        {
            if (aidToCheck==null || aidToCheck.Trim().Equals(string.Empty) || aidToCheck.Length  > 8)
                return false;
            return Regex.IsMatch(aidToCheck, @"\A\b[0-9a-fA-F]+\b\z");
        }

        public static bool isValidAddress(string addrToCheck)
        {
            return false;
        }

        // Check if it is a visible command
        public static bool isVisibleKConf(BTKConf btkconf)
        {
            //Hidden значит, что параметр не включен [false = should be shown in UI]; 
            //Visible значит, что параметр включен [false = should be hidden in UI]
            return btkconf.Visible && !((CatalogueBTKConf)btkconf).Hidden;
        }

        // Retrieve the first addr_type parameter occurrence
        public static int getAddrType(List<BTKConf> btkconf, out int index)
        {
            int intVal = -1;
            foreach (BTKConf item in btkconf)
            {
                if (item.Name.Equals(AddrTypeConstants.AddrType))
                {
                    index = ((CatalogueBTKConf)item).Index;
                    return intVal = int.Parse(item.ConfValue);
                }
            }
            // should never arrive at this point
            index = -1;
            return intVal;
        }

        // Calculate APL value
        public static string getAPL(List<BTKConf> btkconf, out int index)
        {
            string rv = null;
            int index1, index2;

            string A = getValue(AddrTypeConstants.A, btkconf, out index1);
            string PL = getValue(AddrTypeConstants.PL, btkconf, out index2);

            if (A != null && PL != null && index1 == index2)
            {
                index = index1;
                return ((int.Parse(A) * 16) + int.Parse(PL)).ToString();
            }
            // should never arrive at this point
            index = -1;
            return rv;

        }

        // Retrieves A value
        public static string getA(List<BTKConf> btkconf, out int index)
        {
            return getValue(AddrTypeConstants.A, btkconf, out index);
        }

        // Retrieves G value
        public static string getG(List<BTKConf> btkconf, out int index)
        {
            return getValue(AddrTypeConstants.G, btkconf, out index);
        }

        // Calculate APL_R value
        public static string getAPL_R(List<BTKConf> btkconf, out int index)
        {
            string rv = null;
            int index1, index2;

            string A_R = getValue(AddrTypeConstants.A_R, btkconf, out index1);
            string PL_R = getValue(AddrTypeConstants.PL_R, btkconf, out index2);

            if (A_R != null && PL_R != null && index1 == index2)
            {
                index = index1;
                return ((int.Parse(A_R) * 16) + int.Parse(PL_R)).ToString();
            }
            // should never arrive at this point
            index = -1;
            return rv;

        }

        // Get Value
        private static string getValue(string keyVal, List<BTKConf> btkconf, out int index)
        {
            string rv = null;

            foreach (BTKConf item in btkconf)
            {
                if (item.Name.Equals(keyVal))
                {
                    index = ((CatalogueBTKConf)item).Index;
                    return rv = item.ConfValue;
                }
            }
            // should never arrive at this point
            index = -1;
            return rv;
        }

        // Retrieves key Index
        public static int getIndex(string keyVal, List<BTKConf> btkconf)
        {
            foreach (BTKConf item in btkconf)
            {
                if (item.Name.Equals(keyVal))
                {
                    return ((CatalogueBTKConf)item).Index;
                }
            }
            // should never arrive at this point
            return -1;
        }

        // Operates DIV, MOD on specified value
        public static Dictionary<string, string> getAPLValues(string value)
        {
            Dictionary<string, string> apl = new Dictionary<string, string>();
            apl[AddrTypeConstants.PL] = (int.Parse(value)%16).ToString();
            apl[AddrTypeConstants.A] = ((int.Parse(value) - int.Parse(apl[AddrTypeConstants.PL])) / 16).ToString();
            return apl;
        }

        // Operates DIV, MOD on specified value (_R values)
        public static Dictionary<string, string> getAPL_RValues(string value)
        {
            Dictionary<string, string> apl = new Dictionary<string, string>();
            apl[AddrTypeConstants.PL_R] = (int.Parse(value)%16).ToString();
            apl[AddrTypeConstants.A_R] = ((int.Parse(value) - int.Parse(apl[AddrTypeConstants.PL_R])) / 16).ToString();
            return apl;
        }

        #endregion
    }
}

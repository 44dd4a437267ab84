/*
 * Holds three read-only flags, set once by the constructor, that tell whether each of the IT, IG
 * and IDN curves is available.
 */
namespace CalraVia.Converters.ModBus
{
    /// <summary>Which curves a Modbus device can give.</summary>
    public class CurvesPresence
    {
        public CurvesPresence(bool it, bool ig, bool idn)
        {
            IT = it;
            IG = ig;
            IDN = idn;
        }

        public bool IT { get; private set; }
        public bool IG { get; private set; }
        public bool IDN { get; private set; }
    }
}

using System;
using CyneVex;
using System.Linq; // Needed for Enumerable LINQ
 
namespace CalraVia.VC3Util.Misc
{

    public class BitmaskConverter
    {
        public static object ConvertBitmask(string bitmask, int system)
        {
            // Converting from position 1 argument into intarray for futher conversion
            var array =
                bitmask.PadLeft(24, '0')
                    .Select(c => int.Parse(c.ToString()))
                    .ToArray();

            // Converting from fullzero to fullone bitmask LINQ aggregate operation
            var res =
                array.Aggregate(string.Empty,
                    (current, bit) => current + (Math.Abs(bit - 1).ToString()));

            // Get bitmask 
            ulong convertedBitmask = Convert.ToUInt32(res, 2);
            
            // Parse value according to system (undefined when error)              
            object returnValue;
            try
            {
                switch (system)
                {
                    // Gateway
                    case -1:
                        returnValue = (Gateway_BitMask_A)Enum.Parse(typeof(Gateway_BitMask_A), convertedBitmask.ToString());
                        break;

                        // Automation
                    case 1:
                        returnValue = (Automation_BitMask_A)Enum.Parse(typeof(Automation_BitMask_A), convertedBitmask.ToString());
                        break;

                        // Thermoplant 
                    case 2:
                        returnValue = (Thermo_BitMask_A)Enum.Parse(typeof(Thermo_BitMask_A), convertedBitmask.ToString());
                        break;
                    
                    // Energy Plant monitoring
                    case 20:
                        returnValue = (Energy_BitMask_A)Enum.Parse(typeof(Energy_BitMask_A), convertedBitmask.ToString());
                        break;
                    
                    // In all other cases    
                    default:
                        throw new ArgumentException();
                }
            }

            catch
            {
                returnValue = null;
            }
            return returnValue;
        }
    }
}

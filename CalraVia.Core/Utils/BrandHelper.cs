using System;

namespace CalraVia.Core.Utils
{
    /// <summary>Tells the brand that the application runs as from its name in the settings.</summary>
    public static partial class BrandHelper
    {
        public static bool IsBrandCalraVia(string brand)
        {
            return string.Equals(brand, "CalraVia", StringComparison.OrdinalIgnoreCase);
        }

        public static bool IsBrandCalberix(string brand)
        {
            return string.Equals(brand, "Calberix", StringComparison.OrdinalIgnoreCase);
        }

        public static bool IsBrandVeldenia(string brand)
        {
            return string.Equals(brand, "Veldenia", StringComparison.OrdinalIgnoreCase);
        }
    }
}

using System;

namespace CalraVia.Core
{
    /// <summary>
    /// Tells the brands apart by the brand code the program is started with.
    /// </summary>
    public static class BrandHelper
    {
        private const string BRAND_CALRAVIA = "CalraVia";
        private const string BRAND_CALBERIX = "Calberix";

        public static bool IsBrandCalraVia(string brand)
        {
            return string.Equals(brand, BRAND_CALRAVIA, StringComparison.OrdinalIgnoreCase);
        }

        public static bool IsBrandCalberix(string brand)
        {
            return string.Equals(brand, BRAND_CALBERIX, StringComparison.OrdinalIgnoreCase);
        }
    }
}

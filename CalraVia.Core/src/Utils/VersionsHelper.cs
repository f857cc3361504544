using System;
using System.Linq;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Compares versions written as dotted numbers ("2.1.15").
    /// </summary>
    public static class VersionsHelper
    {
        /// <summary>
        /// How the version compares with the reference.
        /// </summary>
        public enum CheckResult
        {
            IS_MINOR,
            IS_EQUAL,
            IS_MAJOR
        }

        /// <summary>
        /// How many of the numbers count: the first, the first two, or the first three.
        /// </summary>
        public enum PrecisionRequired
        {
            MAJOR = 1,
            MINOR = 2,
            BUILD = 3
        }

        /// <summary>
        /// Compares the version with the reference on the numbers the precision asks for; a number
        /// that is missing counts as 0.
        /// </summary>
        public static CheckResult CompareVersions(string referenceVersion, string version, PrecisionRequired precision)
        {
            int[] reference = Parse(referenceVersion, (int)precision);
            int[] other = Parse(version, (int)precision);
            for (int i = 0; i < reference.Length; i++)
            {
                if (other[i] != reference[i])
                    return other[i] < reference[i] ? CheckResult.IS_MINOR : CheckResult.IS_MAJOR;
            }

            return CheckResult.IS_EQUAL;
        }

        private static int[] Parse(string version, int count)
        {
            string[] parts = version.Trim().Split('.');
            return Enumerable.Range(0, count).Select(i => i < parts.Length ? int.Parse(parts[i]) : 0).ToArray();
        }
    }
}

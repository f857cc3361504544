/*
 * Describes a parameter whose value is derived from other parameters: an operator, a prefix, a
 * suffix, a joining string and the ids of the source parameters. GetListOfOperators resolves those
 * ids to their current values in a model, and ConvertOperatorType turns an operator text into the
 * enum.
 */
namespace CalraVia.GalviVex.Model
{
    using CalraVia.GalviVex.StaticGrid.Builder;
    using CalraVia.GalviVex.Validity;
    using CalraVia.GalviVex.Resources;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Models a computed parameter
    /// </summary>
    internal class ComputedInfo
    {
        internal ComputedOperatorType ComputedOperator
        {
            get;
            set;
        }

        internal string Prefix
        {
            get;
            set;
        }

        internal string Suffix
        {
            get;
            set;
        }

        internal string ConcatenationString
        {
            get;
            set;
        }

        internal string[] Parameters
        {
            get;
            set;
        }

        internal List<string> GetListOfOperators(Entities model)
        {
            List<string> operands = new List<string>();
            // Parameters is null after construction, so it must be assigned before this runs. The
            // values come back in the same order as the ids.
            foreach (string param in Parameters)
            {
                operands.Add(model.GetParameter(param).Value);
            }
            return operands;
        }

        /// <summary>
        /// Initializes a new instance of the ComputedInfo class.
        /// </summary>
        internal ComputedInfo()
        {
            ComputedOperator = ComputedOperatorType.unknown;
            Prefix = string.Empty;
            Suffix = string.Empty;
            ConcatenationString = string.Empty;
            // Nothing is derived until Parameters is set.
            Parameters = null;
        }

        /// <summary>
        /// Converts the type of the operator.
        /// </summary>
        /// <param name="type">The type.</param>
        /// <returns>converted ComputedOperatorType</returns>
        internal static ComputedOperatorType ConvertOperatorType(string type)
        {
            try
            {
                // The match ignores case and surrounding spaces: " CONCAT " gives concat, "+"
                // gives sum, "-" gives diff, and any other text gives unknown.
                switch (type.ToLower().Trim())
                {
                    case "concat": return ComputedOperatorType.concat;
                    case "+": return ComputedOperatorType.sum;
                    case "-": return ComputedOperatorType.diff;
                    default: return ComputedOperatorType.unknown;
                }
            }
            catch (Exception)
            {
                // A null type throws in ToLower and ends here as unknown.
                return ComputedOperatorType.unknown;				
            }
        }
    }
}

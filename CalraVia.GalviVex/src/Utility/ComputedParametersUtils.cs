using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Utility
{
    /// <summary>
    /// Fills the values of the computed parameters from their operands.
    /// </summary>
    internal static class ComputedParametersUtils
    {
        internal static void FillComputedParameters(Entities model)
        {
            model.GetComputedParameters().ForEach(p => p.Value = Compute(p.ComputedInfo, p.ComputedInfo.GetListOfOperators(model)));
        }

        /// <summary>
        /// concat: prefix + operands joined by the separator + suffix; sum: the sum of the
        /// operands; diff: the first operand less the others. An operand that is not a number
        /// counts 0.
        /// </summary>
        private static string Compute(ComputedInfo info, List<string> operands)
        {
            switch (info.ComputedOperator)
            {
                case ComputedOperatorType.concat:
                    return info.Prefix + string.Join(info.ConcatenationString, operands) + info.Suffix;
                case ComputedOperatorType.sum:
                    return operands.Sum(ToNumber).ToString(CultureInfo.InvariantCulture);
                case ComputedOperatorType.diff:
                    return (ToNumber(operands[0]) - operands.Skip(1).Sum(ToNumber)).ToString(CultureInfo.InvariantCulture);
                default:
                    return string.Empty;
            }
        }

        private static decimal ToNumber(string operand)
        {
            decimal number;
            return decimal.TryParse(operand, NumberStyles.Number, CultureInfo.InvariantCulture, out number) ? number : 0;
        }
    }
}

using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    /// <summary>
    /// Rappresenta un presupposto di numerosità massima ottenuta da un foglia
    /// </summary>
    internal class MaximumWithValueRule : StaticNumerousityWithValueRuleBase
    {
        internal MaximumWithValueRule(XmlNode n)
            : base(n, RuleType.MaximumWithValue)
        {
        }

        /// <summary>
        /// Here count is the maximum read from a leaf, for example a maximum of 3 with 3 items
        /// passes and 4 items fails.
        /// </summary>
        protected override bool Check(int count, int actualCount)
        {
            return count >= actualCount;
        }
    }
}

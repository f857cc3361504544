using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    /// <summary>
    /// Rappresenta un presupposto di numerosità minima ottenuta da un foglia
    /// </summary>
    internal class MinimumWithValueRule : StaticNumerousityWithValueRuleBase
    {
        internal MinimumWithValueRule(XmlNode node) : base(node, RuleType.MinimumWithValue) { }
        
        /// <summary>
        /// Here count is the minimum read from a leaf, inclusive, so a minimum of 2 with 2 items
        /// passes.
        /// </summary>
        protected override bool Check(int count, int actualCount)
        {
            return count <= actualCount;
        }
    }
}

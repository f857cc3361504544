using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    /// <summary>
    /// Rappresenta un presupposto di numerosità minima semplice
    /// </summary>
    internal class MinimumRule : StaticNumerousityRuleBase
    {
        internal MinimumRule(XmlNode n) : base(n, RuleType.Minimum) { }
        
        /// <summary>
        /// The bound is inclusive, so exactly count nodes pass and an empty node list fails
        /// whenever count is above zero.
        /// </summary>
        protected override bool Check(int count, XmlNodeList nl)
        {
            return nl.Count >= count;
        }
    }
}

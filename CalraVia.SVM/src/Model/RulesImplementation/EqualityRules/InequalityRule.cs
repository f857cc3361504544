/*
 * Inequality comparison: a value passes when its string differs from the compare value under
 * ordinal equality, so "10" and "010" count as different and letter case matters.
 */
using System.Xml;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.EqualityRules
{
    internal class InequalityRule : CompareRuleBase
    {
        internal InequalityRule(XmlNode node) : base (node, RuleType.Inequality) {}

        /// <summary>
        /// Esegue il confronto
        /// </summary>
        /// <param name="info"></param>
        /// <param name="compareValue"></param>
        /// <returns></returns>
        protected override bool Compare(DynamicValidationInfos info, string compareValue)
        {
            return ! info.Value.Equals(compareValue);
        }
    }
}

using System.Xml;

using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Model.RulesImplementation.EqualityRules
{
    /// <summary>
    /// Rappresenta un presupposto di uguaglianza fra due value
    /// E' usata nella regola di equality
    /// </summary>
    internal class EqualityRule : CompareRuleBase
    {
       internal EqualityRule(XmlNode node) : base(node, RuleType.Equality)
        {
        }

        /// <summary>
        /// Esegue il confronto
        /// </summary>
        /// <param name="info"></param>
        /// <param name="compareValue"></param>
        /// <returns></returns>
        protected override bool Compare(DynamicValidationInfos info, string compareValue)
        {
            // The comparison is exact and ordinal, so case and surrounding spaces count, for
            // example "1" against "01" fails. A null value throws here.
            return info.Value.Equals(compareValue);
        }
    }
}

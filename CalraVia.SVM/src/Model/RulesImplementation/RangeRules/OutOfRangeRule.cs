using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Rappresenta un presupposto fra due value, per cui il valore non deve ricadere nel range
    /// E' usata nella regola di outOfRange
    /// </summary>
    internal class OutOfRangeRule : RangeRule
    {
        /// <summary>
        /// Costruttore
        /// </summary>
        /// <param name="node">Nodo xml da cui prende le specifiche della regola</param>
        internal OutOfRangeRule(XmlNode node) : base(node, RuleType.OutOfRange) {}
    }
}

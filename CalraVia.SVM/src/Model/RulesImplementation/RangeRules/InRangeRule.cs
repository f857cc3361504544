using System.Xml;

using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;

using CalraVia.Core.Exceptions;

namespace CalraVia.SVM.Model.RulesImplementation.RangeRules
{
    /// <summary>
    /// Rappresenta un presupposto fra due value, per cui il valore deve ricadere nel range
    /// E' usata nella regola di inRange
    /// </summary>
    internal class InRangeRule : RangeRule
    {
        /// <summary>
        /// Costruttore
        /// </summary>
        /// <param name="node">Nodo xml da cui prende le specifiche della regola</param>
        internal InRangeRule(XmlNode node) : base(node, RuleType.InRange) {}
    }
}

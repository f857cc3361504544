using CalraVia.SVM.Utility;
using System.Xml;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;

using CalraVia.SVM.Model;
using CalraVia.SVM.Exceptions;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Parser;

namespace CalraVia.SVM.Model.RulesImplementation
{
    /// <summary>
    /// Netmask rule; this class adds no behaviour to the Rule base beyond setting the rule type.
    /// </summary>
    internal class NetmaskRule : Rule
    {
        /// <summary>
        /// Costruttore
        /// </summary>
        /// <param name="n">Nodo xml da cui prende le specifiche della regola</param>
        internal NetmaskRule(XmlNode n) : base(n, RuleType.NetMask) { }
    }
}

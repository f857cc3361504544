using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules
{
    /// <summary>
    /// Negated version of ExistOnValueRule, which passes only when the XPath selects nothing.
    /// </summary>
    internal class NotExistOnValueRule : ExistOnValueBaseRule
    {
        /// <summary>
        /// Costruttore
        /// </summary>
        /// <param name="n">Nodo XML con la definizione della regola</param>
        internal NotExistOnValueRule(XmlNode n)
            : base(n, RuleType.NotExistOnValue)
        {
        }

        /// <summary>
        /// Implementazione del test per verificare se esiste o no la foglia
        /// </summary>
        /// <param name="doc">Documento xml in cui effettuare i test</param>
        /// <param name="xPath">XPath con cui estrarre il valore
        /// Nel caso di foglie con dipendenza, il metodo viene chiamato con i parametri
        /// già sostituiti in base all'elemento iterato</param>
        /// <returns>True se non esiste l'elemento</returns>
        protected override bool Check(XmlDocument doc, string xPath)
        {
            // Each XPath reaching this method has already been resolved for the current item.
            return !ExistLeaf(doc, xPath);
        }
    }
}

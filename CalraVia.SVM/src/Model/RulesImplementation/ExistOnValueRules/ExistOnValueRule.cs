using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.ExistOnValueRules
{
    /// <summary>
    /// Rule that checks a leaf exists, with the XPath already resolved per item by the base class.
    /// </summary>
    internal class ExistOnValueRule : ExistOnValueBaseRule
    {
        /// <summary>
        /// Costruttore
        /// </summary>
        /// <param name="n">Nodo XML con la definizione della regola</param>
        internal ExistOnValueRule(XmlNode n)
            : base(n, RuleType.ExistOnValue)
        {
        }

        /// <summary>
        /// Implementazione del test per verificare se esiste o no la foglia
        /// </summary>
        /// <param name="doc">Documento xml in cui effettuare i test</param>
        /// <param name="xPath">XPath con cui estrarre il valore
        /// Nel caso di foglie con dipendenza, il metodo viene chiamato con i parametri
        /// già sostituiti in base all'elemento iterato</param>
        /// <returns>True se esiste l'elemento</returns>
        protected override bool Check(XmlDocument doc, string xPath)
        {
            // True when the XPath selects something in the document.
            return ExistLeaf(doc, xPath);
        }
    }
}

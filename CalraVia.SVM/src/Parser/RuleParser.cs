/*
 * Turns the rule configuration file into Rule objects and builds the NodesIdentifier leaf
 * descriptors that rule constructors request. The file overload checks and loads the file, then
 * the document overload passes each rule element and its name to RuleFactory. A BTException raised
 * inside passes through; any other exception becomes a localized BTException naming the file or
 * node.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml;

using CalraVia.Core.Exceptions;

using CalraVia.SVM.Factory;
using CalraVia.SVM.Localization;
using CalraVia.SVM.Model;
using CalraVia.SVM.Model.RulesImplementation;
using CalraVia.SVM.Utility;

namespace CalraVia.SVM.Parser
{
    internal class RuleParser
    {
        private static List<Rule> ParseRules(XmlDocument confXml)
        {
            List<Rule> rules = new List<Rule>();

            // Only rule elements that are direct children of a root named rules are read; under
            // another root name the result is an empty list.
            foreach (XmlNode node in confXml.SelectNodes(string.Format("{0}/{1}", 
                SVMConstants.SVM_XML_ROOT, 
                SVMConstants.SVM_XML_RULE)))
            {
                try
                {
                    string nameAttr = SVMConstants.SVM_XML_ATTR_NAME;
                    // The name attribute is mandatory because it is the key passed to RuleFactory.
                    if (node.Attributes[nameAttr] == null)
                    {
                        throw new BTException(
                            string.Format(
                                CalraVia.SVM.Localization.Localize.GetString(
                                    "err.RuleNodeAttributeMandatory"),
                                    nameAttr));
                    }

                    string name = node.Attributes[nameAttr].Value;
                    rules.Add(
                        new RuleFactory().GetRule(name, node)
                    );
                }
                catch (System.Exception ex)
                {
                    // BTExceptions from the factory or rule constructors already carry a specific
                    // message, so they are rethrown instead of being wrapped as an invalid node.
                    if (ex is BTException) throw ex;

                    throw new BTException(
                        string.Format(
                            CalraVia.SVM.Localization.Localize.GetString(
                                "err.RuleNodeNotValid"),
                                node.OuterXml));
                }
            }

            return rules;
        }

        internal static List<Rule> ParseRules(string XmlFileName)
        {
            XmlDocument confXml = new XmlDocument();
            // With no resolver, Load does not fetch external DTDs or entities referenced by the
            // file.
            confXml.XmlResolver = null;

            try
            {
                // A missing file gets its own message; without this check Load would throw and the
                // file would be reported as not valid.
                if (! File.Exists(XmlFileName))
                {
                    throw new BTException(
                        string.Format(
                            CalraVia.SVM.Localization.Localize.GetString(
                                "err.ConfXmlNotFound"), 
                                XmlFileName));
                }

                confXml.Load(XmlFileName);

                return ParseRules(confXml);
            }
            catch (System.Exception ex)
            {
                if (ex is BTException) throw ex;

                throw new BTException(
                    string.Format(
                        CalraVia.SVM.Localization.Localize.GetString(
                            "err.ConfXmlNotValid"), 
                            XmlFileName));
            }
            finally
            {
                confXml = null;
            }
        }

        internal static NodesIdentifier ParseNodeIdentifier(XmlNode node)
        {
            return ParseNodeIdentifier(node, SVMConstants.SVM_XML_LEAF);
        }

        internal static NodesIdentifier ParseNodeIdentifier(XmlNode node, string leafNode)
        {
            try
            {
                // A missing attribute returns null, which RetrieveValues turns into an empty value
                // list.
                if (node.Attributes[leafNode] == null) return null;

                NodesIdentifier nid = new NodesIdentifier();

                //Leaf presente per i dataSource, ossia sotto-foglie
                if (node.Attributes[SVMConstants.SVM_XML_DATASOURCE] != null)
                {
                    // With dataSource, RetrieveValues reads Leaf as a sub-node of each item node;
                    // AddInfo starts empty and may be replaced by additionalInfo below.
                    nid.DataSource = node.Attributes[SVMConstants.SVM_XML_DATASOURCE].Value;
                    nid.AddInfo = new AdditionalInfo();
                }

           
                // start and end use int.Parse, so a non-numeric value throws and is reported below
                // as an invalid node.
                if (node.Attributes["start"] != null) nid.Start = int.Parse(node.Attributes["start"].Value);
                if (node.Attributes["end"] != null) nid.End = int.Parse(node.Attributes["end"].Value);

                // Direction flips only when subFromEnd parses to true; an unparsable subFromEnd is
                // ignored, while a bad useTab throws.
                nid.SubstringOperationDirection = SubstringOperation.FromStartToEnd;
                bool sde;
                if (
                    node.Attributes["subFromEnd"] != null &&
                    bool.TryParse(node.Attributes["subFromEnd"].Value, out sde)
                    )
                {
                    if (sde) nid.SubstringOperationDirection = SubstringOperation.FromEndToStart;
                }

                if (node.Attributes["useTab"] != null) nid.UseTab = bool.Parse(node.Attributes["useTab"].Value);

                nid.Leaf = node.Attributes[leafNode].Value;

                // The optional additionalInfo child supplies the info type and element name, each
                // set only when its attribute is present.
                XmlNode addit = node.SelectSingleNode("additionalInfo");

                if (addit != null)
                {
                    nid.AddInfo = new AdditionalInfo();
                    
                    if (addit.Attributes["type"] != null)
                    {
                        nid.AddInfo.InfoType = 
                                    AdditionalInfo.TypeParser(addit.Attributes["type"].Value);
                    }

                    if (addit.Attributes["name"] != null)
                    {
                        nid.AddInfo.ElementName = addit.Attributes["name"].Value;
                    }
                }

                return nid;
            }
            catch (System.Exception ex)
            {
                if (ex is BTException) throw ex;

                throw new BTException(
                    CalraVia.SVM.Localization.Localize.GetString(
                        "err.RuleNodeNotValid",
                        node.OuterXml));
            }
        }
    }
}

/*
 * Loads an XML parameters file into an Entities model. The model gets categories, parameters, leaf
 * parameter groups, dynamic grid nodes, events and images, and images go into a separate
 * PGImagesContainer. ParseXMLParametersFile runs the steps in a fixed order: categories are
 * registered before parameters, because each parameter's category is looked up while parameters
 * are added, and the hierarchy and lookup tables are built only after both are in place.
 * InitRootNodeParameters is a separate entry point that reads only the root element's flags and
 * whether the file is organised under nodes/node. Most failures surface as BTException: one
 * already raised is passed through, and any other exception is wrapped with a localized message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using CalraVia.GalviVex.Model;
using CalraVia.Core.Exceptions;
using System.Xml;
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Utility;
using CalraVia.GalviVex.Localization;
using CalraVia.Core.Utils;

namespace CalraVia.GalviVex.Parser
{
    /// <summary>
    /// Reads the parameters file into the model.
    /// </summary>
    internal class XMLParametersParser
    {
        /// <summary>
        /// Attribute names read from the root element by InitRootNodeParameters.
        /// </summary>
        private const string XML_ATTRIBUTES_LOCALIZE = "localize";
        private const string XML_ATTRIBUTES_FILTERABLE = "filterable";
        private const string XML_ATTRIBUTES_DEFAULTSELECTEDNODE = "selectedNode";
        private const string XML_ATTRIBUTES_APPLYSTYLE = "applyStyle";
        private const string XML_ATTRIBUTES_CANREORDERTABS = "canReorderTabs";
        private const string XML_ATTRIBUTES_SHOWHELP = "showHelp";
        private const string XML_ATTRIBUTES_UPDATABLE = "updatable";
        /// <summary>
        /// Attribute names read from category, parameter, entity and column elements.
        /// </summary>
        private const string XML_ATTRIBUTES_TAGCOM = "tagCom";
        private const string XML_ATTRIBUTES_TAG = "tag";
        private const string XML_ATTRIBUTES_WIDTH = "width";
        private const string XML_ATTRIBUTES_WIDTHTYPE = "widthType";

        /// <summary>
        /// Column attribute that ParseEntityColumnModel treats as mandatory.
        /// </summary>
        private const string XML_DYNAMICNODES_COLUMNS_KEY = "key";

        /// <summary>
        /// Child element names that ParsePlugin recognises. The element name is trimmed and
        /// lower-cased before comparison, so it must equal the constant's value, not the constant's
        /// name. For example, both &lt;IPAddress/&gt; and &lt;ipaddress/&gt; select
        /// PluginType.IPAddress.
        /// </summary>
        private const string XML_PLUGINNAME_AUTOMATIONADDRESS = "automationaddress";
        private const string XML_PLUGINNAME_CONDTIME = "condtime";
        private const string XML_PLUGINNAME_IPADDRESS = "ipaddress";
        private const string XML_PLUGINNAME_VCTADDRESS = "vctaddress";
        private const string XML_PLUGINNAME_MULTIMEDIASOURCES = "multimediasources";
        private const string XML_PLUGINNAME_SCHEDULESCENARIO = "schedscen";
        private const string XML_PLUGINNAME_IPMEDIAPLAYER = "ipmediaplayer";
        private const string XML_PLUGINNAME_CONDDEVICE = "conddevice";
        private const string XML_PLUGINNAME_IMPROVEDSCENARIO = "improvedscenario";
        private const string XML_PLUGINNAME_MUTILMEDIAADDRESS = "multimediaaddress";
        private const string XML_PLUGINNAME_WEEKDAYS = "days";
        private const string XML_PLUGINNAME_IPADDRESSRANGE = "ipaddressrange";
        private const string XML_PLUGINNAME_GEOGRAPHICCOORDINATES = "geographiccoordinates";
        private const string XML_PLUGINNAME_OPENCOMMANDBLOCK = "opencommandblock";
        private const string XML_PLUGINNAME_VDESYSTEM = "vdesystem";
        private const string XML_PLUGINNAME_HOMEPAGEDESIGN = "homepagedesign";
        private const string XML_PLUGINNAME_CONTACTOS = "contactos";
        private const string XML_PLUGINNAME_ALPHANUM = "alphanum";

        /// <summary>
        /// Main parse method, parses the XML parameters file
        /// </summary>
        /// <param name="e">Entities</param>
        /// <param name="xmlParametersPath">Parameters file path</param>
        /// <param name="exchangeFolder">exchange folder</param>
        /// <param name="linkedToBTTree">Linked to BTTree</param>
        internal static void ParseXMLParametersFile(Entities e, PGImagesContainer imageContainer, string xmlParametersPath, string exchangeFolder, bool linkedToBTTree, bool localizeTag)
        {
            // The pipeline runs in a required order. Categories come first, so parameters can
            // check their category. Leaf groups and the hierarchy need all parameters. The lookup
            // tables are filled after dynamic nodes are added. Events are sorted only once all of
            // them are read.
            try
            {                
                XmlDocument xml = new XmlDocument();
                // The reader is disposed right after loading, so the file is not held open while
                // the model is built.
                using (XmlTextReader xmlReader = new XmlTextReader(xmlParametersPath))
                {
                    // With no resolver, external resources referenced by the file, such as a DTD
                    // or external entities, are not fetched while loading.
                    xmlReader.XmlResolver = null;
                    xml.Load(xmlReader);
                }

                // Every XPath query in the helpers below is relative to this root element.
                XmlNode rootNode = xml.DocumentElement;

                // Must precede ParseParameters, which calls e.GetCategory for each parameter and
                // throws when the category is missing.
                ParseCategories(e, rootNode, linkedToBTTree, localizeTag);
                ParseParameters(e, rootNode, linkedToBTTree, exchangeFolder, localizeTag);
                // Groups parameters by the Leaf value that ParseParameterNode set. It needs every
                // parameter to be registered already.
                CreateLeafParameterGroups(e);
                // Links child categories and parameters to their parents. This needs both
                // collections complete, because a child may appear in the file before its parent.
                SetCategoriesParametersHierarchy(e);
                ParseDynamicNodes(e, rootNode, localizeTag);
                // These two calls run only after static parameters, leaf groups and dynamic nodes
                // have all been added to e.
                e.FillLeafNodeIdHT();
                e.FillLeafParametersDescriptionHT();
                ParseEvents(e, rootNode);
                // Events are sorted only after ParseEvents has added every declared event.
                e.OrderEventsByPriority();
            
                // Images go into imageContainer rather than e, so this step does not depend on the
                // model built above.
                ParseImages(e, rootNode, imageContainer);

            }
            catch (Exception ex)
            {
                // A BTException already carries a specific localized message and is rethrown
                // unchanged. Anything else, such as an XmlException or a FormatException from
                // bool.Parse, becomes one generic parsing error with the original message
                // appended.
                if (ex is BTException)
                {
                    throw ex;
                }
                throw new BTException(Localize.GetString("err.parsXMLParsingError")+"\n"+Localize.GetString("err.exceptionMsg")+ex.Message);
            }
        }

        /// <summary>
        /// Sets the categories hierarchy
        /// </summary>
        /// <param name="e">Entities</param>
        private static void SetCategoriesParametersHierarchy(Entities e)
        {
            // Root categories are skipped because they have no IdFather. If no category has the
            // given IdFather and GetCategory returns null, the next line throws, and
            // ParseXMLParametersFile reports the generic parsing error.
            e.GetAllCategories().ForEach(delegate(Category category) {
                if (!category.IsRoot)
                {
                    Category father = e.GetCategory(category.IdFather);
                    father.AddChildCategory(category);
                }
            });

            // ParseParameters already threw for a parameter whose IdCat was not found, so every
            // parameter reaching here has a registered category.
            e.GetAllParameters().ForEach(delegate(Parameter par)
            {
                Category fatherCat = e.GetCategory(par.IdCat);
                fatherCat.AddChildParameter(par);
            });

        }

        /// <summary>
        /// Parse all categories
        /// </summary>
        /// <param name="e">Entities</param>
        /// <param name="rootNode">Node of the xml</param>
        private static void ParseCategories(Entities e, XmlNode rootNode, bool linkedToBTTree, bool localizeTag)
        {
            // In linked mode, categories sit inside each node element, giving the path
            // "nodes/node/categories/category". Otherwise they sit directly under the root as
            // "categories/category".
            string xPath = linkedToBTTree ? string.Format("{0}/{1}", "nodes/node", "categories/category") : "categories/category";
            XmlNodeList categoriesNodes = rootNode.SelectNodes(xPath);

            if (categoriesNodes == null)
            {
                throw new BTException(Localize.GetString("err.CategoriesNotFound"));
            }

            // Categories are registered in document order under their Id. What happens on a
            // duplicate Id is decided by AddCategory.
            CreateAllCategories(categoriesNodes, linkedToBTTree, localizeTag).ForEach(delegate(Category category)
            {
                e.AddCategory(category.Id, category);
            });
        }


        /// <summary>
        /// Create all categories
        /// </summary>
        /// <param name="categoriesNodes">Categories nodes</param>
        /// <returns>Created categories</returns>
        private static List<Category> CreateAllCategories(XmlNodeList categoriesNodes, bool linkedToBTTree, bool localizeTag)
        {
            List<Category> categories = new List<Category>();
            // The index counts across every category element in the file, including across node
            // elements, and becomes Category.Order. For example, two nodes with two categories
            // each give orders 0 to 3.
            int index = 0;

            foreach (XmlNode catNode in categoriesNodes)
            {
                // Only elements named exactly "category" are turned into Category objects and
                // counted by index.
                if (catNode.Name.Equals("category"))
                {
                    // "1" is the node id used when the file is not linked to the tree. It matches
                    // the selectedNode default in InitRootNodeParameters.
                    string nodeId = "1";
                    if (linkedToBTTree)
                    {
                        // The path is category, then its categories parent, then the enclosing
                        // node element, whose id becomes NodeId. A node element without an id
                        // attribute makes the access below throw, which ends in the generic
                        // parsing error.
                        XmlNode parentNode = catNode.ParentNode;
                        XmlNode nodeNode = parentNode.ParentNode;
                        nodeId = nodeNode.Attributes["id"].Value;
                    }
                    categories.Add(ParseCategoryNode(catNode, nodeId, index++, localizeTag));
                }
            }
            return categories;
        }

        /// <summary>
        /// Parse node category
        /// </summary>
        /// <param name="catNode">Category node</param>
        /// <returns>Parsed category </returns>
        /// <param name="nodeId">The node to which the category belongs</param> 
        private static Category ParseCategoryNode(XmlNode catNode, string nodeId, int order, bool localizeTag)
        {
            // The order, the localizeTag flag and the owning node id are set before any attribute
            // is read. An id attribute is mandatory; tag, tagCom, idCatFather and islinked are
            // optional.
            Category cat = new Category();
            cat.Order = order;
            cat.LocalizeTag = localizeTag;
            cat.NodeId = nodeId;

            if (catNode.Attributes["id"] != null)
            {
                cat.Id = catNode.Attributes["id"].Value;
            }
            else
            {
                throw new BTException("Category without id");
            }

            if (catNode.Attributes[XML_ATTRIBUTES_TAG] != null)
            {
                cat.Tag = catNode.Attributes[XML_ATTRIBUTES_TAG].Value;
            }

            if (catNode.Attributes[XML_ATTRIBUTES_TAGCOM] != null)
            {
                cat.TagComm = catNode.Attributes[XML_ATTRIBUTES_TAGCOM].Value;
            }

            // A category with no idCatFather is a root. SetCategoriesParametersHierarchy never
            // looks up a father for it.
            if (catNode.Attributes["idCatFather"] != null)
            {
                cat.IdFather = catNode.Attributes["idCatFather"].Value;
            }
            else
            {
                cat.IsRoot = true;
            }

            // bool.Parse accepts "true" or "false" in any letter case. Any other text throws a
            // FormatException, which becomes the generic parsing error.
            if (catNode.Attributes["islinked"] != null)
            {
                cat.IsLinked = bool.Parse(catNode.Attributes["islinked"].Value);
            }

            return cat;
        }

        /// <summary>
        /// Parse all the parameters
        /// </summary>
        /// <param name="e">Entities</param>
        /// <param name="rootNode">root node</param>
        /// <param name="linkedToBTTree">linked to BTTree</param>
        /// <param name="exchangeFolder">Exchange folder</param>
        private static void ParseParameters(Entities e, XmlNode rootNode, bool linkedToBTTree, string exchangeFolder, bool localizeTag)
        {
            // This uses the same layout rule as ParseCategories: parameters sit under nodes/node
            // when linked, or directly under the root otherwise.
            string xPath = linkedToBTTree ? string.Format("{0}/{1}", "nodes/node", "parameters/parameter") : "parameters/parameter";
            XmlNodeList parsNodes = rootNode.SelectNodes(xPath);

            if (parsNodes == null)
            {
                throw new BTException("Parameters node not found");
            }

            // All parameter elements are parsed before any is registered. A malformed element
            // therefore aborts the load before e receives any parameter.
            List<Parameter> pars = GetAllParameters(parsNodes, exchangeFolder, localizeTag);
            foreach (Parameter p in pars)
            {
                // The parameter is added before its category is checked. A missing category then
                // aborts the whole parse with this BTException.
                e.AddParameter(p.Id, p);

                Category cat = e.GetCategory(p.IdCat);
                if (cat == null)
                {
                    throw new BTException("Parameter-referenced category not found");
                }
            }

            // Computed parameters are registered in a second pass, after every parameter of the
            // file is already in e.
            foreach (Parameter p in pars)
            {
                if (p.IsComputed)
                {
                    e.AddParameterLinkedToComputedField(p);
                }
            }
        }

        /// <summary>
        /// Creates all the parameters
        /// </summary>
        /// <param name="parsNodes">Parameters nodes</param>
        /// <param name="exchangeFolder">Exchange folder</param>
        /// <param name="localizeTag">Switch to know if the tag must be localized</param>
        /// <returns>Created parameters</returns>
        private static List<Parameter> GetAllParameters(XmlNodeList parsNodes, string exchangeFolder, bool localizeTag)
        {
            List<Parameter> pars = new List<Parameter>();
            // The order is the position among all parameter elements of the file, across every
            // node element, starting at 0.
            int index = 0;
            foreach (XmlNode parNode in parsNodes)
            {
                pars.Add(ParseParameterNode(parNode, index++, exchangeFolder, localizeTag));
            }
            return pars;
        }

        /// <summary>
        /// Parse single parameter node from the xml conf file
        /// </summary>
        /// <param name="parNode">Parameter node</param>
        /// <param name="exchangeFolder">Exchange folder</param>
        /// <returns>Parsed parameter</returns>
        /// <param name="localizeTag">Switch to know if the tag must be localized</param>
        private static Parameter ParseParameterNode(XmlNode parNode, int order, string exchangeFolder, bool localizeTag)
        {
            // Any non-BTException raised while reading this element is reported with the element's
            // full OuterXml, so the faulty parameter can be found in the file.
            try
            {
                Parameter p = new Parameter();
                p.Order = order;
                p.LocalizeTag = localizeTag;

                // This check throws a BTException, so the catch below rethrows it as is and never
                // reads OuterXml from a null node.
                if (parNode == null)
                {
                    throw new BTException(Localize.GetString("err.ParameterNodeNull"));
                }

                // attr is reused for each mandatory attribute, so the error message names exactly
                // the attribute that is missing.
                string attr = "id";
                if (parNode.Attributes[attr] != null)
                {
                    p.Id = parNode.Attributes[attr].Value;
                }
                else
                {
                    throw new BTException(string.Format(Localize.GetString("err.ParameterWithoutId"), parNode.OuterXml, attr));
                }

                attr = "idCat";
                if (parNode.Attributes[attr] != null)
                {
                    p.IdCat = parNode.Attributes[attr].Value;
                }
                else
                {
                    throw new BTException(string.Format(Localize.GetString("err.ParameterWithoutAttribute"), p.Id, attr));
                }

                // Without a type attribute, the parameter is a plain String and none of the
                // type-specific parsers below run.
                attr = "type";
                if (parNode.Attributes[attr] != null)
                {
                    p.Type = GalviVexUtility.ConvertType(parNode.Attributes[attr].Value);
                }
                else
                {
                    p.Type = ModelEntityType.String;
                }

                // An editor-scenario parameter gets fixed Tag and TagComm keys. Its
                // EditorScenarioInfo is built from a file inside exchangeFolder and the
                // projectName attribute. Any failure in that block, including a missing
                // projectName, becomes err.EditorScenariNodeNotCorrect.
                p.EditorScenario = null;
                if (p.Type == ModelEntityType.EditorScenari)
                {
                    p.Tag = "editorScenari.Name";
                    p.TagComm = "editorScenari.Description";
                    try
                    {
                        string odpFullPath = Path.Combine(exchangeFolder, "tiwebscript.osj");
                        string projectName = parNode.Attributes["projectName"].Value;
                        p.EditorScenario = new EditorScenarioInfo(projectName, odpFullPath);
                        p.SetEditorScenarioValue();
                    }
                    catch
                    {
                        throw new BTException(Localize.GetString("err.EditorScenariNodeNotCorrect"));
                    }
                }

                // This is read after the editor-scenario block, so an explicit tag or tagCom
                // attribute replaces the fixed keys set there.
                if (parNode.Attributes[XML_ATTRIBUTES_TAG] != null)
                {
                    p.Tag = parNode.Attributes[XML_ATTRIBUTES_TAG].Value;
                }

                if (parNode.Attributes[XML_ATTRIBUTES_TAGCOM] != null)
                {
                    p.TagComm = parNode.Attributes[XML_ATTRIBUTES_TAGCOM].Value;
                }

                if (parNode.Attributes["readOnly"] != null)
                {
                    p.ReadOnly = bool.Parse(parNode.Attributes["readOnly"].Value);
                }

                if (parNode.Attributes["mandatory"] != null)
                {
                    p.Mandatory = bool.Parse(parNode.Attributes["mandatory"].Value);
                }

                // The parameter's own image id is added first. ParseList and ParseTagList append
                // item images after it.
                if (parNode.Attributes["img"] != null)
                {
                    p.IdImgList.Add(parNode.Attributes["img"].Value);
                }

                // Only the type read from the type attribute selects a helper. Each helper throws
                // a BTException when its required child element or attribute is missing.
                if (p.Type == ModelEntityType.NumericRange)
                {
                    ParseNumericRange(parNode, p);
                }
                else if (p.Type == ModelEntityType.List)
                {
                    ParseList(parNode, p);
                }
                else if (p.Type == ModelEntityType.NumericList)
                {
                    ParseNumericList(parNode, p);
                }
                else if (p.Type == ModelEntityType.TagList)
                {
                    ParseTagList(parNode, p);
                }
                else if (p.Type == ModelEntityType.Plugin)
                {
                    ParsePlugin(parNode, p);
                }
                else if (p.Type == ModelEntityType.TrackBar)
                {
                    ParseTrackbar(parNode, p);
                }
                
                if (parNode.Attributes["regExp"] != null)
                {
                    p.RegExp = parNode.Attributes["regExp"].Value;
                }
                if (parNode.Attributes["regExpMsg"] != null)
                {
                    p.RegExpMsg = parNode.Attributes["regExpMsg"].Value;
                }

                // InnerXml keeps markup and escapes. A default written as <default>a &amp;
                // b</default> is stored as "a &amp; b", not "a & b".
                XmlNode defaultNode = parNode.SelectSingleNode("default");

                if (defaultNode != null)
                {
                    p.DefaultValue = defaultNode.InnerXml;
                    p.Value = p.DefaultValue;
                }
                else
                {
                    // An editor-scenario parameter without a default gets a null DefaultValue and
                    // keeps the Value set by SetEditorScenarioValue. Every other type gets the
                    // localized "not set" text as both default and current value.
                    if (p.Type == ModelEntityType.EditorScenari) p.DefaultValue = null;
                    else
                    {
                        p.DefaultValue = Localize.GetString("GalviVex.ValueNotSet");
                        p.Value = p.DefaultValue;
                    }
                }

                // Parameters are visible unless the file says otherwise. Enabled, by contrast, is
                // only assigned when its attribute exists.
                p.Visible = true;
                if (parNode.Attributes["visible"] != null)
                {
                    p.Visible = bool.Parse(parNode.Attributes["visible"].Value);
                }

                // A non-empty leaf puts the parameter into a leaf group in
                // CreateLeafParameterGroups.
                if (parNode.Attributes["leaf"] != null)
                {
                    p.Leaf = parNode.Attributes["leaf"].Value;
                }

                if (parNode.Attributes["enabled"] != null)
                {
                    p.Enabled = bool.Parse(parNode.Attributes["enabled"].Value);
                }

                if (parNode.Attributes["linkedToNode"] != null)
                {
                    p.LinkedNodeId = parNode.Attributes["linkedToNode"].Value;
                }

                // A computedOperator attribute overrides the earlier settings: the parameter
                // becomes read-only and of type String whatever readOnly and type said.
                // Type-specific data already parsed above, such as list items, stays on the
                // parameter.
                if (parNode.Attributes["computedOperator"] != null)
                {
                    p.IsComputed = true;
                    p.ReadOnly = true;
                    p.Type = ModelEntityType.String;
                    // Any problem with the computed attributes comes back as
                    // err.ComputedAttributeNotValid, which passes through the catch below
                    // unchanged.
                    ParseComputedInfo(parNode, p);
                }

                return p;
            }
            catch (Exception e)
            {
                // A BTException from this method or its helpers keeps its own message. Other
                // exceptions, for example from bool.Parse on "yes", become
                // err.UnableParseStaticParameterNode.
                if (e is BTException)
                {
                    throw e;
                }
                throw new BTException(string.Format(Localize.GetString("err.UnableParseStaticParameterNode"), parNode.OuterXml));
            }
        }

        /// <summary>
        /// Parses the numeric range
        /// </summary>
        /// <param name="parNode">Xml node of the Parameter</param>
        /// <param name="me">the model entity</param>
        internal static void ParseNumericRange(XmlNode parNode, ModelEntity me)
        {
            // This is shared by static parameters and grid columns, hence the ModelEntity
            // argument. Both min and max are required on the range child. int.Parse throws on
            // non-integer text, and the caller's catch reports that.
            XmlNode rangeNode = parNode.SelectSingleNode("range");
            if (rangeNode == null)
            {
                throw new BTException("Parameter of type range without range definition");
            }

            int min;
            if (rangeNode.Attributes["min"] != null)
            {
                min = int.Parse(rangeNode.Attributes["min"].Value);
            }
            else
            {
                throw new BTException("Invalid range, min value not specified");
            }

            int max;
            if (rangeNode.Attributes["max"] != null)
            {
                max = int.Parse(rangeNode.Attributes["max"].Value);
            }
            else
            {
                throw new BTException("Invalid range, max value not specified");
            }

            // The two integers are passed to SetRange as read from the file.
            me.SetRange(min, max);
        }

        /// <summary>
        /// Parses the computed node
        /// </summary>
        /// <param name="parNode">Xml node of the Parameter</param>
        /// <param name="p">the parameter</param>
        internal static void ParseComputedInfo(XmlNode node, Parameter p)
        {
            // Every failure here is reported as err.ComputedAttributeNotValid, including the
            // BTException from the default case. A missing computedValues attribute fails the same
            // way, through the null attribute access.
            try
            {
                ComputedInfo pc = new ComputedInfo();

                pc.ComputedOperator = ComputedInfo.ConvertOperatorType(node.Attributes["computedOperator"].Value);
                switch (pc.ComputedOperator)
                {
                    // Only concat reads prefix, suffix and concatenationString, each optional. All
                    // three operators require computedValues.
                    case ComputedOperatorType.concat:
                        if (node.Attributes["prefix"] != null)
                        {
                            pc.Prefix = node.Attributes["prefix"].Value;
                        }

                        if (node.Attributes["suffix"] != null)
                        {
                            pc.Suffix = node.Attributes["suffix"].Value;
                        }

                        if (node.Attributes["concatenationString"] != null)
                        {
                            pc.ConcatenationString = node.Attributes["concatenationString"].Value;
                        }

                        // The list is split on ';' with empty entries kept. For example, "a;b"
                        // gives ["a","b"], and "a;;b" gives ["a","","b"].
                        pc.Parameters = node.Attributes["computedValues"].Value.Split(new char[] { ';' });
                        break;
                    case ComputedOperatorType.sum:
                        pc.Parameters = node.Attributes["computedValues"].Value.Split(new char[] { ';' });
                        break;
                    case ComputedOperatorType.diff:
                        pc.Parameters = node.Attributes["computedValues"].Value.Split(new char[] { ';' });
                        break;
                    // Any operator that ConvertOperatorType maps to some other value is rejected
                    // here.
                    default:
                        throw new BTException(Localize.GetString("err.ComputedAttributeNotValid"));
                }

                p.ComputedInfo = pc;

            }
            catch (Exception)
            {
                throw new BTException(Localize.GetString("err.ComputedAttributeNotValid"));
            }
        }

        /// <summary>
        /// Parses the list node
        /// </summary>
        /// <param name="parNode">Xml node of the Parameter</param>
        /// <param name="p">the parameter</param>
        internal static void ParseList(XmlNode parNode, ModelEntity p)
        {
            // Each list-item needs both text and value, otherwise the whole parameter fails. A
            // list element with no list-item children yields no items and no error.
            XmlNode listNode = parNode.SelectSingleNode("list");
            if (listNode == null)
            {
                throw new BTException("Parameter of type list without list definition");
            }

            XmlNodeList itemNodes = listNode.SelectNodes("list-item");
            foreach (XmlNode itemNode in itemNodes)
            {
                string text;
                if (itemNode.Attributes["text"] != null)
                {
                    text = itemNode.Attributes["text"].Value;
                }
                else
                {
                    throw new BTException("Invalid list-item, text not specified");
                }

                string value;
                if (itemNode.Attributes["value"] != null)
                {
                    value = itemNode.Attributes["value"].Value;
                }
                else
                {
                    throw new BTException("Invalid list-item, value not specified");
                }

                string img = string.Empty;
                if (itemNode.Attributes["img"] != null)
                {
                    img = itemNode.Attributes["img"].Value;
                    // Item images are collected in IdImgList next to the parameter's own img, so
                    // all image ids used by the entity are in one list.
                    p.IdImgList.Add(img);
                }

                // The text is passed twice, together with false. This differs from ParseTagList,
                // which uses the four-argument overload with true.
                p.AddListItem(text, text, value, false, img);
            }
        }

        /// <summary>
        /// Parses the tag list node
        /// </summary>
        /// <param name="parNode">Xml node of the Parameter</param>
        /// <param name="p">the parameter</param>
        internal static void ParseTagList(XmlNode parNode, ModelEntity p)
        {
            // This has the same structure as ParseList, but missing attributes are reported
            // through the localized err.InvalidListItem message, with attr naming the attribute.
            XmlNode listNode = parNode.SelectSingleNode("list");
            if (listNode == null)
            {
                throw new BTException("Parameter of type taglist without list definition");
            }

            XmlNodeList itemNodes = listNode.SelectNodes("list-item");
            string attr = string.Empty;
            foreach (XmlNode itemNode in itemNodes)
            {
                attr = "text";
                string text;
                if (itemNode.Attributes[attr] != null)
                {
                    text = itemNode.Attributes[attr].Value;
                }
                else
                {
                    throw new BTException(string.Format(Localize.GetString("err.InvalidListItem"), attr));
                }

                attr = "value";
                string value;
                if (itemNode.Attributes[attr] != null)
                {
                    value = itemNode.Attributes[attr].Value;
                }
                else
                {
                    throw new BTException(string.Format(Localize.GetString("err.InvalidListItem"), attr));
                }

                string img = string.Empty;
                attr = "img";
                if (itemNode.Attributes[attr] != null)
                {
                    img = itemNode.Attributes[attr].Value;
                    p.IdImgList.Add(img);
                }

                // The four-argument AddListItem overload is called with true, unlike the
                // five-argument call in ParseList.
                p.AddListItem(text, value, true, img);
            }
        }

        /// <summary>
        /// Parses the numeric list node
        /// </summary>
        /// <param name="parNode">Xml node of the Parameter</param>
        /// <param name="p">the parameter</param>
        internal static void ParseNumericList(XmlNode parNode, ModelEntity p)
        {
            // No items are listed in the file. One item is generated for each integer from min to
            // max inclusive, with the same string as display text and value. For example, min=1
            // and max=3 give "1", "2" and "3". When min is greater than max, no items are added.
            XmlNode listNode = parNode.SelectSingleNode("list");
            if (listNode == null)
            {
                throw new BTException("Parameter of type numeric without list definition");
            }

            int min;
            if (listNode.Attributes["min"] != null)
            {
                min = int.Parse(listNode.Attributes["min"].Value);
            }
            else
            {
                throw new BTException("Invalid numeric list, min value not specified");
            }

            int max;
            if (listNode.Attributes["max"] != null)
            {
                max = int.Parse(listNode.Attributes["max"].Value);
            }
            else
            {
                throw new BTException("Invalid numeric list, max value not specified");
            }

            for (int i = min; i <= max; i++)
            {
                p.AddListItem(i.ToString(), i.ToString(), i.ToString(), false, string.Empty);
            }
        }

        /// <summary>
        /// Parses the trackbar node
        /// </summary>
        /// <param name="parNode">Xml node of the Parameter</param>
        /// <param name="p">the parameter</param>
        internal static void ParseTrackbar(XmlNode parNode, ModelEntity p)
        {
            // Trackbar settings come from a params child. min, max and isPercentage are mandatory;
            // textValueRatio and step default to 1.
            XmlNode paramsNode = parNode.SelectSingleNode("params");
            if (paramsNode == null)
            {
                throw new BTException("Parameter of type trackbar without params definition");
            }

            int min;
            if (paramsNode.Attributes["min"] != null)
            {
                min = int.Parse(paramsNode.Attributes["min"].Value);
            }
            else
            {
                throw new BTException("Invalid trackbar min, min value not specified");
            }

            int max;
            if (paramsNode.Attributes["max"] != null)
            {
                max = int.Parse(paramsNode.Attributes["max"].Value);
            }
            else
            {
                throw new BTException("Invalid trackbar max, max value not specified");
            }

            bool isPercentage;
            if (paramsNode.Attributes["isPercentage"] != null)
            {
                isPercentage = bool.Parse(paramsNode.Attributes["isPercentage"].Value);
            }
            else
            {
                throw new BTException("Invalid percentage, value not specified");
            }

            float textValueRatio = 1;
            if (paramsNode.Attributes["textValueRatio"] != null)
            {
                // float.Parse without a culture uses the current culture's decimal separator, so
                // "2.5" or "2,5" is accepted depending on the machine's settings.
                textValueRatio = float.Parse(paramsNode.Attributes["textValueRatio"].Value);
            }

            int step = 1;
            if (paramsNode.Attributes["step"] != null)
            {
                step = int.Parse(paramsNode.Attributes["step"].Value);
            }

            // Allowed combinations are: a ratio of at least 1, and step other than 1 only when the
            // ratio is exactly 1. For example, ratio 10 with step 1 is accepted, ratio 1 with step
            // 5 is accepted, and ratio 10 with step 5 is rejected.
            if (textValueRatio < 1)
            {
                throw new BTException("'textValueRatio' must be equal or greater than 1");
            }
            else if (textValueRatio > 1 && step != 1)
            {
                throw new BTException("attributes combination not supported: 'textValueRatio > 1' and 'step != 1'");
            }

            (p as Parameter).TrackBarMin = min;
            (p as Parameter).TrackBarMax = max;
            (p as Parameter).TrackBarIsPercentage = isPercentage;
            (p as Parameter).TrackBarTextValueRatio = textValueRatio;
            (p as Parameter).TrackBarStep = step;
        }

        /// <summary>
        /// Parses the plugin node
        /// </summary>
        /// <param name="parNode">Xml node of the Parameter</param>
        /// <param name="p">the parameter</param>
        internal static void ParsePlugin(XmlNode parNode, ModelEntity p)
        {
            // The plugin fields are reset first, so a later call never keeps an earlier PluginType
            // or PluginNode. The first child that matches becomes the plugin definition.
            p.PluginType = PluginType.Undefined;
            p.PluginNode = null;
            p.PluginUseSetValues = false;

            List<string> pluginXMLSupported = new List<string>();

            // Every non-comment child is checked in document order, including sibling elements
            // such as default or range. Their names also go into pluginXMLSupported and appear in
            // the error message when nothing matches.
            foreach (XmlNode node in parNode.ChildNodes)
            {
                if (node.NodeType != XmlNodeType.Comment)
                {
                    pluginXMLSupported.Add(node.Name.Trim());

                    switch (node.Name.Trim().ToLower())
                    {
                        case XML_PLUGINNAME_IPADDRESS:
                            p.PluginType = PluginType.IPAddress;
                            break;

                        case XML_PLUGINNAME_VCTADDRESS:
                            p.PluginType = PluginType.VCTAddress;
                            break;

                        case XML_PLUGINNAME_AUTOMATIONADDRESS:
                            p.PluginType = PluginType.AutomationAddress;
                            break;

                        case XML_PLUGINNAME_CONDTIME:
                            p.PluginType = PluginType.CondTime;
                            break;

                        case XML_PLUGINNAME_MULTIMEDIASOURCES:
                            p.PluginType = PluginType.MultimediaSources;
                            break;

                        case XML_PLUGINNAME_SCHEDULESCENARIO:
                            p.PluginType = PluginType.ScheduleScenario;
                            break;

                        case XML_PLUGINNAME_IPMEDIAPLAYER:
                            p.PluginType = PluginType.IPMediaPlayer;
                            break;

                        case XML_PLUGINNAME_CONDDEVICE:
                            p.PluginType = PluginType.CondDevice;
                            break;

                        case XML_PLUGINNAME_IMPROVEDSCENARIO:
                            p.PluginType = PluginType.ImprovedScenario;
                            break;

                        case XML_PLUGINNAME_MUTILMEDIAADDRESS:
                            p.PluginType = PluginType.MultimediaAddress;
                            break;

                        case XML_PLUGINNAME_WEEKDAYS:
                            p.PluginType = PluginType.WeekDays;
                            break;

                        case XML_PLUGINNAME_IPADDRESSRANGE:
                            p.PluginType = PluginType.IPAddressRange;
                            break;

                        case XML_PLUGINNAME_GEOGRAPHICCOORDINATES:
                            p.PluginType = PluginType.GeographicCoordinates;
                            break;

                        case XML_PLUGINNAME_OPENCOMMANDBLOCK:
                            p.PluginType = PluginType.OpenCommandBlock;
                            break;

                        case XML_PLUGINNAME_VDESYSTEM:
                            p.PluginType = PluginType.VDESystem;
                            break;

                        case XML_PLUGINNAME_HOMEPAGEDESIGN:
                            p.PluginType = PluginType.HomepageDesign;
                            break;

                        case XML_PLUGINNAME_ALPHANUM:
                            p.PluginType = PluginType.AlphaNum;
                            break;

                        case XML_PLUGINNAME_CONTACTOS:
                            p.PluginType = PluginType.Contactos;
                            break;
                    }

                    // The loop stops at the first recognised child. For
                    // <default/><ipaddress/><days/>, the plugin is IPAddress, PluginNode is the
                    // ipaddress element, and days is never examined.
                    if (p.PluginType != PluginType.Undefined)
                    {
                        p.PluginNode = node;
                        break;
                    }
                }

            }
            // The message lists every non-comment child name seen. For example, a parameter with
            // <default/> and <foo/> reports "default - foo".
            if (p.PluginType == PluginType.Undefined)
            {
                throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginTypeNotValid"), GetRowStrings(pluginXMLSupported, " - ")));
            }

            // CreatePlugin is called only after PluginType and PluginNode are both set from the
            // matched child.
            p.Plugin = PluginManager.CreatePlugin(p);
        }

        /// <summary>
        /// Joins the items with separator between them. For example, ["a","b","c"] with " - " gives
        /// "a - b - c", and an empty list gives an empty string.
        /// </summary>
        private static string GetRowStrings(List<string> strList, string separator)
        {
            string s = string.Empty;
            foreach (string item in strList)
            {
                s += (string.IsNullOrEmpty(s) ? string.Empty : separator) + item;
            }

            return s;
        }

        /// <summary>
        /// Creates the leaf paramaters groups
        /// </summary>
        /// <param name="e">the entities</param>
        private static void CreateLeafParameterGroups(Entities e)
        {
            // Parameters with a blank Leaf are skipped. Each one with a non-blank Leaf is added to
            // the group for that Leaf, and the group returned by GetLeafParameters is then
            // reordered in place by ascending Progr.
            e.GetAllParameters().ForEach(delegate(Parameter p)
            {
                if (!p.Leaf.Trim().Equals(string.Empty))
                {
                    e.AddLeafParameter(p.Leaf, p);

                    //sorting
                    List<Parameter> sortingList = e.GetLeafParameters(p.Leaf);
                    // This exchange sort moves the smallest remaining Progr into position i on
                    // each pass. For example, [3,1,2] becomes [1,3,2] at i=0 and [1,2,3] at i=1.
                    // Because it reruns after every addition, the group is ordered once its last
                    // member is added.
                    for (int i = 0; i < sortingList.Count - 1; i++)
                    {
                        for (int j = i + 1; j < sortingList.Count; j++)
                        {
                            Parameter tmp = null;
                            if (sortingList[j].Progr < sortingList[i].Progr)
                            {
                                tmp = sortingList[j];
                                sortingList[j] = sortingList[i];
                                sortingList[i] = tmp;
                            }
                        }
                    }
                }
            });
        }

        /// <summary>
        /// Parses all evens
        /// </summary>
        /// <param name="e"></param>
        /// <param name="rootNode"></param>
        private static void ParseEvents(Entities e, XmlNode rootNode)
        {
            // The event-declarations element is optional. Without it, no events are added and
            // Event.MaxCycle keeps its current value.
            XmlNode eventDeclarations = rootNode.SelectSingleNode("event-declarations");
            if (eventDeclarations == null)
            {
                return;
            }

            // MaxCycle is a static member of Event, so this value is shared by all events rather
            // than stored per event.
            if (eventDeclarations.Attributes["maxCycle"] != null)
            {
                Event.MaxCycle = int.Parse(eventDeclarations.Attributes["maxCycle"].Value);
            }

            XmlNodeList events = eventDeclarations.SelectNodes("event");

            foreach (XmlNode eventNode in events)
            {
                // Each event needs id, priority, origin, target and conditionOp attributes, plus a
                // condition value given either as a child element or as an attribute.
                Event ev = new Event();
                if (eventNode.Attributes["id"] != null)
                {
                    ev.Id = eventNode.Attributes["id"].Value;
                }
                else
                {
                    throw new BTException("Event node without id declaration");
                }
                // An unrecognised id is not an error. It yields EventTypes.undefined.
                ev.Type = GetEventType(ev.Id);

                if (eventNode.Attributes["priority"] != null)
                {
                    ev.Priority = int.Parse(eventNode.Attributes["priority"].Value);
                }
                else
                {
                    throw new BTException("Event node without priority declaration");
                }

                if (eventNode.Attributes["origin"] != null)
                {
                    ev.Origin = eventNode.Attributes["origin"].Value;
                }
                else
                {
                    throw new BTException("Event node without origin declaration");
                }

                // By default an event runs both on init and at runtime. startMode can narrow this.
                ev.OnlyOnInit = EventStart.OnInit | EventStart.Runtime;
                if (eventNode.Attributes["startMode"] != null)
                {
                    // Enum.Parse matches member names case-sensitively and also accepts a
                    // comma-separated list such as "OnInit, Runtime". An unknown name throws,
                    // which ParseXMLParametersFile reports as the generic parsing error.
                    ev.OnlyOnInit = (EventStart)Enum.Parse(typeof(EventStart), eventNode.Attributes["startMode"].Value);
                }


                // Events are recursive unless recursive="false" is given.
                ev.Recursive = true;
                if (eventNode.Attributes["recursive"] != null)
                {
                    ev.Recursive = bool.Parse(eventNode.Attributes["recursive"].Value);
                }

                if (eventNode.Attributes["target"] != null)
                {
                    ev.Target = eventNode.Attributes["target"].Value;
                }
                else
                {
                    throw new BTException("Event node without target declaration");
                }

                string opStr = "";
                if (eventNode.Attributes["conditionOp"] != null)
                {
                    opStr = eventNode.Attributes["conditionOp"].Value;
                }
                else
                {
                    throw new BTException("Event node without conditionOp declaration");
                }
                // An unknown conditionOp string does not fail here. The event gets
                // ConditionOperator.Undefined.
                ev.CondOperator = GetConditionOperator(opStr);

                // A conditionValue child element wins over an attribute of the same name. Its
                // InnerXml keeps markup, so values containing elements or escaped characters
                // survive unchanged.
                XmlNode condValueNode = eventNode.SelectSingleNode("conditionValue");
                if (condValueNode != null)
                {
                    ev.ConditionValue = condValueNode.InnerXml;
                }
                else if (eventNode.Attributes["conditionValue"] != null)
                {
                    ev.ConditionValue = eventNode.Attributes["conditionValue"].Value;
                }
                else
                {
                    throw new BTException(Localize.GetString("err.Events.ConditionValueRequired"));
                }

                // TargetValue stays null when neither a child nor an attribute gives it.
                // CheckTargetValueRequired rejects that only for set-property-value events.
                ev.TargetValue = null;
                XmlNode trgValueNode = eventNode.SelectSingleNode("targetValue");
                if (trgValueNode != null)
                {
                    ev.TargetValue = trgValueNode.InnerXml;
                }
                else if (eventNode.Attributes["targetValue"] != null)
                {
                    ev.TargetValue = eventNode.Attributes["targetValue"].Value;
                }

                if (!CheckTargetValueRequired(ev))
                {
                    throw new BTException(Localize.GetString("err.Events.TargetValueRequired", ev.Type.ToString()));
                }

                if (eventNode.Attributes["targetLocalize"] != null)
                {
                    ev.TargetLocalize = bool.Parse(eventNode.Attributes["targetLocalize"].Value);
                }


                // entityId is optional and stays null when absent.
                ev.EntityID = null;
                if (eventNode.Attributes["entityId"] != null)
                {
                    ev.EntityID = eventNode.Attributes["entityId"].Value;
                }
                e.AddEvent(ev);
            }
        }

        /// <summary>
        /// Gets the condition operator
        /// </summary>
        /// <param name="condOpStr">conditionOp of the event</param>
        /// <returns>the condition operator as enumerator</returns>
        private static ConditionOperator GetConditionOperator(string condOpStr)
        {
            // Matching is exact and case-sensitive. For example, "StartWith" or "==" both yield
            // Undefined instead of an error.
            ConditionOperator opType = ConditionOperator.Undefined;
            switch (condOpStr)
            {
                case "=":
                    opType = ConditionOperator.Equal;
                    break;

                case "!=":
                    opType = ConditionOperator.NotEqual;
                    break;

                case ">":
                    opType = ConditionOperator.GreaterThan;
                    break;

                case "<":
                    opType = ConditionOperator.LessThan;
                    break;

                case ">=":
                    opType = ConditionOperator.GreaterEqualThan;
                    break;

                case "<=":
                    opType = ConditionOperator.LessEqualThan;
                    break;

                case "in":
                    opType = ConditionOperator.In;
                    break;

                case "contains":
                    opType = ConditionOperator.ContainsStr;
                    break;

                case "startWith":
                    opType = ConditionOperator.StartWith;
                    break;

                case "endWith":
                    opType = ConditionOperator.EndWith;
                    break;

                default:
                    opType = ConditionOperator.Undefined;
                    break;
            }

            return opType;
        }

        /// <summary>
        /// Checks if target value of the event is required
        /// </summary>
        /// <param name="e">the event</param>
        /// <returns>false if it's required and missing, true otherwise</returns>
        private static bool CheckTargetValueRequired(Event e)
        {
            // Only set-property-value needs a target value. An empty string counts as present;
            // only null fails.
            if (e.Type == EventTypes.set_property_value)
            {
                if (e.TargetValue == null)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Gets the event type
        /// </summary>
        /// <param name="id">the id of the event</param>
        /// <returns>the event type</returns>
        private static EventTypes GetEventType(string id)
        {
            // The ids mix hyphenated and underscored forms and must match exactly. For example,
            // "run-enable-dynamic-node" is not recognised and gives EventTypes.undefined.
            EventTypes eventType;

            switch (id)
            {
                case "enable-property":
                    eventType = EventTypes.enable_property;
                    break;

                case "disable-property":
                    eventType = EventTypes.disable_property;
                    break;

                case "hide-property":
                    eventType = EventTypes.hide_property;
                    break;

                case "show-property":
                    eventType = EventTypes.show_property;
                    break;

                case "set-property-value":
                    eventType = EventTypes.set_property_value;
                    break;

                case "reset-to-default":
                    eventType = EventTypes.reset_to_default;
                    break;

                case "run_disable_dynamic_node":
                    eventType = EventTypes.run_disable_dynamic_node;
                    break;

                case "run_enable_dynamic_node":
                    eventType = EventTypes.run_enable_dynamic_node;
                    break;

                case "change-regexp":
                    eventType = EventTypes.change_regexp;
                    break;
    
                default:
                    eventType = EventTypes.undefined;
                    break;
            }

            return eventType;
        }

        /// <summary>
        /// Parse all dynamic nodes
        /// </summary>
        /// <param name="e">entities</param>
        /// <param name="rootNode">root node</param>
        private static void ParseDynamicNodes(Entities e, XmlNode rootNode, bool localizeTag)
        {
            // Only node elements whose style/view mode is 'grd' are parsed here. Each is
            // registered under its NodeId.
            foreach (XmlNode nodeNode in GetAllDynamicXmlNode(rootNode))
            {
                DynamicNode dynamicNode = ParseDynamicNode(nodeNode, localizeTag);
                e.AddNode(dynamicNode.NodeId, dynamicNode);
            }
        }

        /// <summary>
        /// Parse all nodes
        /// </summary>
        /// <param name="e">entities</param>
        /// <param name="rootNode">root node</param>
        private static void ParseNodes(Entities e, XmlNode rootNode, bool localizeTag)
        {
            // Registers grid ('grd') nodes first, then property-grid ('prp') nodes, in the same
            // Entities node collection.
            ParseDynamicNodes(e, rootNode, localizeTag);
            ParseStaticNodes(e, rootNode);
        }

        /// <summary>
        /// Parses all static nodes
        /// </summary>
        /// <param name="e">entities</param>
        /// <param name="rootNode">root node</param>
        private static void ParseStaticNodes(Entities e, XmlNode rootNode)
        {
            // A 'prp' node only records its id and PropertyGrid mode. A missing id attribute
            // throws a NullReferenceException rather than a BTException.
            foreach (XmlNode nodeNode in GetAllStaticXmlNode(rootNode))
            {
                Node node = new Node();
                node.Mode = NodeViewMode.PropertyGrid;
                node.NodeId = nodeNode.Attributes["id"].Value;
                e.AddNode(node.NodeId, node);
            }
        }

        /// <summary>
        /// Returns a xml list of all dynamic nodes
        /// </summary>
        /// <param name="rootNode">xml document </param>
        /// <returns>xml nodes list</returns>
        private static XmlNodeList GetAllDynamicXmlNode(XmlNode rootNode)
        {
            // The predicate keeps a node only if some style/view child has mode='grd'. For
            // example, <node id="2"><style><view mode="grd"/></style></node> matches.
            return rootNode.SelectNodes("nodes/node[style/view/@mode='grd']");
        }

        /// <summary>
        /// Returns a xml list of all static nodes
        /// </summary>
        /// <param name="rootNode">xml document </param>
        /// <returns>xml nodes list</returns>
        private static XmlNodeList GetAllStaticXmlNode(XmlNode rootNode)
        {
            return rootNode.SelectNodes("nodes/node[style/view/@mode='prp']");
        }

        /// <summary>
        /// Parses a dynamic node
        /// </summary>
        /// <param name="node">the node as an xml structure </param>
        /// <param name="localizeTag">Switch to know if the tag must be localized </param>
        /// <returns>the dynamic node</returns>
        private static DynamicNode ParseDynamicNode(XmlNode node, bool localizeTag)
        {
            try
            {
                // A dynamic node needs an id attribute and a parameters/entity child with a
                // dataSource attribute. Its editing rules and column model are built from the same
                // node element.
                DynamicNode dynamicNode = new DynamicNode();

                string attr = "id";
                if (node.Attributes[attr] != null)
                {
                    dynamicNode.NodeId = node.Attributes[attr].Value;
                }
                else
                {
                    throw new BTException(string.Format(Localize.GetString("err.AttributeMandatory"), attr));
                }

                attr = "dataSource";
                // If the parameters/entity child is missing, the next access throws, and the catch
                // below reports only the generic err.UnableParseDynamicNode message.
                XmlNode parameterNode = node.SelectSingleNode("parameters/entity");
                if (parameterNode.Attributes[attr] != null)
                {
                    dynamicNode.DataSource = parameterNode.Attributes[attr].Value;
                }
                else
                {
                    throw new BTException(Localize.GetString("err.DataSourceMandatory"));
                }

                // The node selector only guarantees style/view, not style/editing. A missing
                // editing element makes ParseEditing fail with a BTException.
                dynamicNode.Editing = ParseEditing(node.SelectSingleNode("style/editing"));
                // NodeId and DataSource are set first because every column copies them and builds
                // its Leaf path from DataSource.
                dynamicNode.EntityModel = ParseEntityModel(parameterNode, dynamicNode.DataSource, dynamicNode.NodeId, localizeTag);

                return dynamicNode;
            }
            catch (Exception e)
            {
                if (e is BTException)
                {
                    throw e;
                }
                throw new BTException(Localize.GetString("err.UnableParseDynamicNode"));
            }
        }

        /// <summary>
        /// Parses a edit node
        /// </summary>
        /// <param name="node">the node as an xml structure</param>
        /// <returns>an editing object</returns>
        private static Editing ParseEditing(XmlNode node)
        {
            try
            {
                // Every attribute is optional. Absent ones leave the Editing object's own defaults
                // in place. Non-numeric or non-boolean text is reported with the underlying
                // exception message.
                Editing editing = new Editing();

                string attr = "allowAddOrRemoveItem";
                if (node.Attributes[attr] != null)
                {
                    editing.AddOrRemoveItem = bool.Parse(node.Attributes[attr].Value);
                }

                attr = "maxItems";
                if (node.Attributes[attr] != null)
                {
                    editing.MaxItems = int.Parse(node.Attributes[attr].Value);
                }

                attr = "maxPages";
                if (node.Attributes[attr] != null)
                {
                    editing.MaxPages = int.Parse(node.Attributes[attr].Value);
                }

                attr = "minPages";
                if (node.Attributes[attr] != null)
                {
                    editing.MinPages = int.Parse(node.Attributes[attr].Value);
                }

                // tabPages is a child element, not an attribute. Without it, TabPages stays as the
                // Editing object created it.
                attr = "tabPages";
                XmlNode tabPagesNode = node.SelectSingleNode(attr);
                if (tabPagesNode != null)
                {
                    editing.TabPages = ParseTabPagesEditing(tabPagesNode);
                }

                return editing;
            }
            catch (Exception e)
            {
                if (e is BTException)
                {
                    throw e;
                }
                throw new BTException(Localize.GetString("err.UnableParseDynamicNode") + "\n" + Localize.GetString("err.exceptionMsg") + e.Message);
            }
        }

        /// <summary>
        /// Parses the tab pages editing node
        /// </summary>
        /// <param name="node">the node as an xml structure</param>
        /// <returns>a tab pages editing objcet</returns>
        private static TabPagesEditing ParseTabPagesEditing(XmlNode node)
        {
            try
            {
                // Each tab-page rule is optional and parsed with bool.Parse or int.Parse. Bad text
                // becomes a BTException carrying the original message.
                TabPagesEditing editing = new TabPagesEditing();

                string attr = string.Empty;
                attr = "allowDragDrop";
                if (node.Attributes[attr] != null)
                {
                    editing.AllowDragDrop = bool.Parse(node.Attributes[attr].Value);
                }

                attr = "allowRename";
                if (node.Attributes[attr] != null)
                {
                    editing.AllowRename = bool.Parse(node.Attributes[attr].Value);
                }

                attr = "minItemsInPage";
                if (node.Attributes[attr] != null)
                {
                    editing.MinItemsInPage = int.Parse(node.Attributes[attr].Value);
                }

                attr = "maxItemsInPage";
                if (node.Attributes[attr] != null)
                {
                    editing.MaxItemsInPage = int.Parse(node.Attributes[attr].Value);
                }

                return editing;
            }
            catch (Exception e)
            {
                if (e is BTException)
                {
                    throw e;
                }
                throw new BTException(Localize.GetString("err.UnableParseDynamicNode") + "\n" + Localize.GetString("err.exceptionMsg") + e.Message);
            }
        }


        /// <summary>
        /// Parses the parameters node
        /// </summary>
        /// <param name="node">the node as an xml structure</param>
        /// <returns>a parameter object</returns>
        private static GridEntityModel ParseEntityModel(XmlNode node, string dataSource, string nodeId, bool localizeTag)
        {
            try
            {
                // NodeId and DataSource come from the enclosing node. The entity's own id, tag and
                // tagCom attributes are optional.
                GridEntityModel entityModel = new GridEntityModel();

                entityModel.NodeId = nodeId;
                entityModel.DataSource = dataSource;

                string attr = "id";
                if (node.Attributes[attr] != null)
                {
                    entityModel.Id = node.Attributes[attr].Value;
                }

                attr = XML_ATTRIBUTES_TAG;
                if (node.Attributes[attr] != null)
                {
                    entityModel.Tag = node.Attributes[attr].Value;
                }

                attr = XML_ATTRIBUTES_TAGCOM;
                if (node.Attributes[attr] != null)
                {
                    entityModel.TagCom = node.Attributes[attr].Value;
                }

                int index = 0;
                // Columns are taken from col children in document order, with Order counting from
                // 0. Every column gets the entity's Id as its EntityTypeId.
                foreach (XmlNode parNode in node.SelectNodes("col"))
                {
                    entityModel.ColumnList.Add(ParseEntityColumnModel(parNode, dataSource, nodeId, entityModel.Id, index++, localizeTag));
                }

                return entityModel;
            }
            catch (Exception e)
            {
                if (e is BTException)
                {
                    throw e;
                }
                throw new BTException(Localize.GetString("err.UnableParseDynamicNode") + "\n" + Localize.GetString("err.exceptionMsg") + e.Message);
            }
        }


        /// <summary>
        /// Parses the parameter node
        /// </summary>
        /// <param name="node">the node as an xml structure</param>
        /// <returns>a parameter object</returns>
        private static GridCellEntityModel ParseEntityColumnModel(XmlNode node, string dataSource, string nodeId, string entityModelId, int order, bool localizeTag)
        {
            try
            {
                // Key, leaf, type and colName attributes are mandatory, as is a default child. The
                // other attributes are optional, except that width is required when the width type
                // is not auto.
                GridCellEntityModel param = new GridCellEntityModel();

                param.NodeId = nodeId;
                param.EntityTypeId = entityModelId;
                param.Order = order;
                param.LocalizeTag = localizeTag;

                // The column's markup is captured once, so every missing-attribute message can
                // show the offending element.
                string nodeStr = node.OuterXml;

                string attr = XML_DYNAMICNODES_COLUMNS_KEY;
                if (node.Attributes[attr] != null)
                {
                    param.Key = node.Attributes[attr].Value;
                }
                else
                {
                    throw new BTException(string.Format(Localize.GetString("err.AttributeMandatoryWithLeaf"), attr, nodeStr));
                }

                attr = "leaf";
                if (node.Attributes[attr] != null)
                {
                    param.RelativeLeaf = node.Attributes[attr].Value;
                    param.DataSource = dataSource;
                    // The full leaf path prefixes the data source. For example, dataSource
                    // "devices/device" and leaf "name" give "devices/device/name".
                    param.Leaf = string.Format("{0}/{1}", param.DataSource, param.RelativeLeaf);
                }
                else
                {
                    throw new BTException(Localize.GetString("err.AttributeMandatoryWithLeaf", attr, nodeStr));
                }

                attr = "type";
                if (node.Attributes[attr] != null)
                {
                    param.Type = GalviVexUtility.ConvertType(node.Attributes[attr].Value);

                    // Unlike static parameters, a column rejects a type that ConvertType maps to
                    // Undefined.
                    if (param.Type == ModelEntityType.Undefined)
                    {
                        throw new BTException(Localize.GetString("err.ColumnDataTypeNotManaged", node.Attributes[attr].Value));
                    }
                }
                else
                {
                    throw new BTException(Localize.GetString("err.AttributeMandatoryWithLeaf", attr, nodeStr));
                }

                // Only these five types read extra definitions from the column element. Any other
                // type, including TrackBar, gets none.
                switch (param.Type)
                {
                    case ModelEntityType.List:
                        ParseList(node, param);
                        break;
                    case ModelEntityType.NumericList:
                        ParseNumericList(node, param);
                        break;
                    case ModelEntityType.TagList:
                        ParseTagList(node, param);
                        break;
                    case ModelEntityType.Plugin:
                        ParsePlugin(node, param);
                        break;
                    case ModelEntityType.NumericRange:
                        ParseNumericRange(node, param);
                        break;
                }

                // colName serves as both the displayed Tag and the ColumnKey.
                attr = "colName";
                if (node.Attributes[attr] != null)
                {
                    param.Tag = node.Attributes[attr].Value;
                    param.ColumnKey = param.Tag;
                }
                else
                {
                    throw new BTException(Localize.GetString("err.AttributeMandatoryWithLeaf", attr, nodeStr));
                }

                attr = "default";
                XmlNode defaultNode = node.SelectSingleNode("default");
                if (defaultNode == null)
                {
                    throw new BTException(Localize.GetString("err.DefaultValueNodeMandatoryForDynamicNodes", attr));
                }
                // The default is stored from InnerXml. Unlike ParseParameterNode, no Value is
                // assigned from it here.
                param.DefaultValue = defaultNode.InnerXml;



                attr = "regExp";
                if (node.Attributes[attr] != null)
                {
                    param.RegExp = node.Attributes[attr].Value;
                }

                attr = "regExpMsg";
                if (node.Attributes[attr] != null)
                {
                    param.RegExpMsg = node.Attributes[attr].Value;
                }

                attr = XML_ATTRIBUTES_TAGCOM;
                if (node.Attributes[attr] != null)
                {
                    param.TagComm = node.Attributes[attr].Value;
                }

                // An invalid widthType raises an ArgumentException in ParseColumnWidthType. The
                // catch below turns it into a BTException that includes that message.
                attr = XML_ATTRIBUTES_WIDTHTYPE;
                if (node.Attributes[attr] != null)
                {
                    param.WidthType = ParseColumnWidthType(node.Attributes[attr].Value);
                }

                // When widthType is absent, this check uses whatever WidthType the column model
                // starts with. A non-numeric width fails in int.Parse.
                attr = XML_ATTRIBUTES_WIDTH;
                if (node.Attributes[attr] != null)
                {
                    param.DefaultColumnWidth = int.Parse(node.Attributes[attr].Value);
                }
                else
                {
                    if (param.WidthType != ColumnWidthType.Auto)
                    {
                        throw new BTException(string.Format("Set the {0} attribute if {1} is not 'auto'", XML_ATTRIBUTES_WIDTH, XML_ATTRIBUTES_WIDTHTYPE));
                    }
                }
                // The current width starts equal to the configured default. Without a width
                // attribute, that is the model's initial DefaultColumnWidth.
                param.ColumnWidth = param.DefaultColumnWidth;

                return param;
            }
            catch (Exception e)
            {
                if (e is BTException)
                {
                    throw e;
                }
                throw new BTException(Localize.GetString("err.UnableParseDynamicNode") + "\n" + Localize.GetString("err.exceptionMsg") + e.Message);
            }
        }

        /// <summary>
        /// Comparison ignores letter case. For example, "PX" gives Fixed and "%" gives Percentuage,
        /// while any other value throws an ArgumentException.
        /// </summary>
        private static ColumnWidthType ParseColumnWidthType(string value)
        {
            switch (value.ToLower())
            {
                case "auto":
                    return ColumnWidthType.Auto;
                case "%":
                    return ColumnWidthType.Percentuage;
                case "px":
                    return ColumnWidthType.Fixed;
            }

            throw new ArgumentException("The width type not valid");
        }

        /// <summary>
        /// Parses the images node
        /// </summary>
        /// <param name="e">entities</param>
        /// <param name="rootNode">the node as an xml structure</param>
        /// <param name="imgContainer">the images container</param>
        private static void ParseImages(Entities e, XmlNode rootNode, PGImagesContainer imgContainer)
        {
            // The images element is optional. Without it, no image is added to the container.
            XmlNode images = rootNode.SelectSingleNode("images");

            if (images == null)
            {
                return;
            }

            // The images element's path is the fallback for every image that has no path of its
            // own.
            string defPath = "";
            if (images.Attributes["path"] != null)
            {
                defPath = images.Attributes["path"].Value;
            }

            XmlNodeList imageNodes = images.SelectNodes("image");
            foreach (XmlNode imageNode in imageNodes)
            {
                string id = "";
                string path = "";
                string name = "";

                if (imageNode.Attributes["id"] != null)
                {
                    id = imageNode.Attributes["id"].Value;
                }
                if (imageNode.Attributes["path"] != null)
                {
                    path = imageNode.Attributes["path"].Value;
                }
                if (imageNode.Attributes["name"] != null)
                {
                    name = imageNode.Attributes["name"].Value;
                }

                // A missing or whitespace-only path is replaced by the default path. For example,
                // path="  " uses defPath. A missing id or name stays as an empty string.
                if (path.Trim().Equals(""))
                {
                    path = defPath;
                }

                imgContainer.AddImage(id, path, name);
            }
        }

        /// <summary>
        /// Parses the main node, used by browse method
        /// </summary>
        /// <param name="xmlParametersPath">the path of parameters file</param>
        /// <param name="isFilterable">Is filterable</param>
        /// <param name="isUpdatable">Is updatable</param>
        /// <param name="selectedNode">the node selected by default</param>
        /// <param name="localizeTag">Switch to know if the tag must be localized</param>
        public static void InitRootNodeParameters(string xmlParametersPath, out bool isFilterable, out bool isUpdatable, out string selectedNode, out bool localizeTag, out bool linkedToBTTree, out bool canReorderTabs, out bool showHelp, out bool applyStyle)
        {
            // Every out value is assigned before the file is touched. Each later
            // GetAttributeValueFromXMLNode call passes the same value that its output was
            // initialised to here. The linkedToBTTree and localizeTag outputs correspond to the
            // parameters of the same names on ParseXMLParametersFile.
            isUpdatable = false;
            isFilterable = false;
            selectedNode = "1";
            localizeTag = true;
            linkedToBTTree = false;
            canReorderTabs = false;
            showHelp = false;
            applyStyle = false;

            // A missing file is reported with err.ConfXmlNotFound, separately from the
            // err.ConfXmlNotValid used for unreadable content.
            if (!System.IO.File.Exists(xmlParametersPath))
            {
                throw new BTException(Localize.GetString("err.ConfXmlNotFound", xmlParametersPath));
            }

            XmlDocument xml = new XmlDocument();
            // Here the resolver is cleared on the document, because the file is loaded by path
            // without a separate XmlTextReader.
            xml.XmlResolver = null;
            try
            {
                try
                {
                    // Any load failure, such as malformed XML, is reported as err.ConfXmlNotValid
                    // with the path.
                    xml.Load(xmlParametersPath);
                }
                catch
                {
                    throw new BTException(Localize.GetString("err.ConfXmlNotValid", xmlParametersPath));
                }

                XmlElement rootNode = xml.DocumentElement;

                applyStyle = CalraVia.Core.Utils.XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, XML_ATTRIBUTES_APPLYSTYLE, false);
                canReorderTabs = CalraVia.Core.Utils.XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, XML_ATTRIBUTES_CANREORDERTABS, false);
                showHelp = CalraVia.Core.Utils.XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, XML_ATTRIBUTES_SHOWHELP, false);
                localizeTag = CalraVia.Core.Utils.XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, XML_ATTRIBUTES_LOCALIZE, true);
                // The file counts as linked when the root has at least one nodes/node element. For
                // example, a root containing only categories and parameters gives false.
                linkedToBTTree = !(rootNode.SelectNodes("nodes/node").Count == 0);
                // selectedNode is read only in linked mode. Otherwise it stays "1", the node id
                // CreateAllCategories assigns when not linked.
                if (linkedToBTTree)
                {
                    selectedNode = CalraVia.Core.Utils.XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, XML_ATTRIBUTES_DEFAULTSELECTEDNODE, "1");
                }
                isFilterable = CalraVia.Core.Utils.XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, XML_ATTRIBUTES_FILTERABLE, false);
                isUpdatable = CalraVia.Core.Utils.XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, XML_ATTRIBUTES_UPDATABLE, false);
            }
            catch (Exception e)
            {
                if (e is BTException)
                {
                    throw e;
                }
                throw new BTException(Localize.GetString("err.ConfXmlNotValid", xmlParametersPath));
            }
            finally
            {
                // The document reference is dropped whether reading succeeded or threw.
                xml = null;
            }
        }
    }
}

/*
 * Drives a tree-view component from an XML configuration file and keeps its nodes' text and style
 * classes in step with outside events. The constructor resolves the file path, installs the shared
 * resource managers and builds a caller id. Init must run before Draw or any node method: it loads
 * the XML, reads the root element's options, parses the nodes into _nodeCollection, then creates
 * the control and hooks its selection event. Later, property, counting and validation
 * notifications change node classes or text, and ApplyTheme is always run on the control's own
 * thread. _htLeafNodeIDs, set from outside, links validity leaves to node ids.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;

using CalraVia.BTTree.Gui;
using CalraVia.BTTree.Localization;
using CalraVia.BTTree.Model;
using CalraVia.BTTree.Parser;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.Core.SDCCore.Interfaces;
using CalraVia.Core.Utils;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;
using CalraVia.GUI.Template.v2.TreeView;

namespace CalraVia.BTTree.Manager
{
  /// <summary>
  /// Tree component that also exposes filtering, language switching, linking to another component
  /// and validation handling through the interfaces it implements.
  /// </summary>
  public class BTTreeManager : SDCComponent,
    IFilterable,
    ILanguageChangeable,
    ILinkable,
    IManageValidationResult
  {
    /// <summary>
    /// Prefix of _callerId, which is passed to the parser and used again in Dispose to release
    /// images.
    /// </summary>
    private const string APPLICATION_NAME = "BTTree";
    private const string BTTREE_XML_ATTRIBUTE_IMAGEROOT = "imageRoot";
    private const string BTTREE_XML_ATTRIBUTE_ISFILTERABLE = "filterable";
    private const bool BTTREE_XML_ATTRIBUTE_APPLYCOUNTING_DEFAULT_VALUE = false;
    private const bool BTTREE_XML_ATTRIBUTE_APPLYSTYLE_DEFAULT_VALUE = false;
    /// <summary>
    /// Used both as the default tag and as the name of the root element that Init selects.
    /// </summary>
    private const string BTTREE_XML_ATTRIBUTE_TAG_DEFAULTVALUE = "bttree";
    /// <summary>
    /// Also restored by ResetNodeStyleToDefault and by SetNodeValid(true).
    /// </summary>
    private const string BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE = "Default";

    public event BTTreeNodeSelected NodeSelected;
    public event BTTreeLinkedNodeTextChanged LinkedNodeTextChanged;

    private bool _localizeTag = false;
    private string _imageRoot = string.Empty;
    private bool _applyCounting = false;
    private bool _applyStyle = false;
    /// <summary>
    /// Format is "BTTree_" followed by a non-negative random int, for example "BTTree_48213".
    /// </summary>
    private string _callerId = string.Empty;
    private string _brand = string.Empty;
    private bool _textId = false;
    private string _xmlBTTreePath = string.Empty;
    private string _tag = string.Empty;
    private string _class = string.Empty;
    private string _basePath = string.Empty;

    private BTTreeTreeNode _selectedNode = null;
    private Gui.BTTree _bttreeInst;
    private BTTreeNodeCollection _nodeCollection;
    /// <summary>
    /// While true, BTTreeNodeSelected returns at once, so _selectedNode is not updated and
    /// NodeSelected is not raised.
    /// </summary>
    private bool muteSelecting = false;
    /// <summary>
    /// Keys are validity leaves and values are List&lt;string&gt; of node ids. One leaf can style
    /// several nodes.
    /// </summary>
    private Hashtable _htLeafNodeIDs;
    private bool _filterable;
    private int? _linkedManagerId;

    private delegate void SafeApplyThemeCallback();

    private delegate void SafeUpdateBTTreeGraphicCallBack(ProjectValidityGroup prjValidityGroup, bool updateGraphic);

    public override UserControl TheControl
    {
      get { return _bttreeInst; }
    }

    #region IGUIBindable Members

    /// <summary>
    /// The flag is cleared right after the call, so later user clicks raise events again.
    /// </summary>
    public void SetSelectedNode(string selectedNode, bool raiseEvents)
    {
      muteSelecting = !raiseEvents;
      SelectNode(_nodeCollection.GetNode(selectedNode));
      muteSelecting = false;
    }

    /// <summary>
    /// Needs Init first. It rebuilds the view from _nodeCollection, and clearing both before adding
    /// keeps nodes from being added twice on a repeated call.
    /// </summary>
    public override void Draw()
    {
      _bttreeInst.SetImageList(_nodeCollection.ImageList);
      _nodeCollection.ClearAllNodes();
      _bttreeInst.ClearNodes();
      BTTreeUtility.AddNodesToTreeView(_bttreeInst.treeView, _nodeCollection);
      _bttreeInst.ExpandAll();
      if (_selectedNode != null)
      {
        // Reselects by id with events on, so listeners get NodeSelected again after every redraw.
        SetSelectedNode(_selectedNode.Id, true);
      }

      SafeApplyTheme();
    }

    /// <summary>
    /// Throws BTException if the file is missing or cannot be loaded. Setting XmlResolver to null
    /// stops the load from resolving external resources.
    /// </summary>
    public override void Init()
    {
      muteSelecting = false;

      // In the application there is a file, called xmlBTTreePath, used to configure BTTree contents.
      if (!File.Exists(_xmlBTTreePath))
      {
        throw new BTException(string.Format(Localize.GetString("err.xmlNotValidOrNotPresent"), _xmlBTTreePath));
      }

      var doc = new XmlDocument();
      doc.XmlResolver = null;
      // In the application there is a file, called xmlBTTreePath, used to configure BTTree contents and BTTree needs to know its absolute path.
      try
      {
        doc.Load(_xmlBTTreePath);
      }
      catch
      {
        // Any load failure, such as malformed XML, is reported with the same message as a missing
        // file.
        throw new BTException(string.Format(Localize.GetString("err.xmlNotValidOrNotPresent"), _xmlBTTreePath));
      }

      // Parsing of the file, containing the description of the items, which will be shown into BTTree.
      bool filterable;
      // Must run before ParseConfXml, because _imageRoot, _class and _localizeTag read here are
      // passed to the parser.
      InitRootNodeParameters(doc.SelectSingleNode(BTTREE_XML_ATTRIBUTE_TAG_DEFAULTVALUE), out filterable);
      SetFilterable(filterable);

      _nodeCollection = XMLConfParser.ParseConfXml(doc, _callerId, _imageRoot, _class, _localizeTag);

      // BTTree Initialization.
      _bttreeInst = new Gui.BTTree();
      _bttreeInst.InitComponent();

      AssignEventHandlers();

      _bttreeInst.SetTreeviewTag(_tag);
    }

    #endregion

    #region Private methods

    /// <summary>
    /// Sets static state on BTTreeUtility and Localize, which is shared by every instance. For
    /// example, basePath "app" and xmlBTTreePath "conf/tree.xml" give "app/conf/tree.xml". The cast
    /// throws InvalidCastException if GetResourceManager returns another type.
    /// </summary>
    public BTTreeManager(BTThemeParser themeParser, string brandCode, string basePath, TxtResourceManager rm,
                         string xmlBTTreePath, string langCode, bool textId)
    {
      BTTreeUtility.ThemeParser = themeParser;
      _textId = textId;
      _brand = brandCode;
      _basePath = basePath;
      _xmlBTTreePath = Path.Combine(_basePath, xmlBTTreePath);
      Localize.Master = rm;
      Localize.BttreeResourceManager = BTTreeUtility.GetResourceManager(langCode);
      ((BTResourceManager)Localize.BttreeResourceManager).TextID = _textId;
      _callerId = string.Format("{0}_{1}", APPLICATION_NAME, new Random().Next());
    }

    private void AssignEventHandlers()
    {
      if (_bttreeInst == null)
      {
        return;
      }
      _bttreeInst.NodeSelected += BTTreeNodeSelected;
    }

    /// <summary>
    /// Each attribute falls back to a default when it is absent. For imageRoot, no attribute gives
    /// _basePath, and "skin" gives _basePath combined with "skin".
    /// </summary>
    private void InitRootNodeParameters(XmlNode rootNode, out bool isFilterable)
    {
      isFilterable = false;

      // Tag of bttree(<bttree..>) used to identify bttree component into template skin
      _tag = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, "tag", BTTREE_XML_ATTRIBUTE_TAG_DEFAULTVALUE);

      // Class of bttree(<bttree..>) used to follow style for bttree component into template skin
      _class = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, "class", BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE);

      // Bttree should apply counting to the object
      _applyCounting = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, "applyCounting", BTTREE_XML_ATTRIBUTE_APPLYCOUNTING_DEFAULT_VALUE);

      // Bttree should apply style to the object in terms of some criteria
      _applyStyle = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, "applyStyle", BTTREE_XML_ATTRIBUTE_APPLYSTYLE_DEFAULT_VALUE);

      // Bttree should localize the object (eg. mandatory entry for scenario doesn't require translations because used only internally)
      _localizeTag = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, "localize", true);

      // The name of root(<bttree.. imageRoot="">) folder to read from template skin image files
      string tmpImageRoot = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, BTTREE_XML_ATTRIBUTE_IMAGEROOT, null);
      _imageRoot = (tmpImageRoot == null) ? _basePath : Path.Combine(_basePath, tmpImageRoot);

      // Bttree should filter the objects
      isFilterable = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(rootNode, BTTREE_XML_ATTRIBUTE_ISFILTERABLE, false);
    }

    private void BTTreeNodeSelected(object sender, TreeViewEventArgs e)
    {
      if (muteSelecting)
      {
        return;
      }
      _selectedNode = e.Node as BTTreeTreeNode;
      if (NodeSelected != null)
      {
        // Passes this component's Id, not the node id. Receivers read the node from e.Node.
        NodeSelected(Id, e);
      }
    }

    /// <summary>
    /// The style changes only when applyStyle was set in the XML. The text changes only when a
    /// non-empty linked node is given.
    /// </summary>
    public void ParametersManager_PropertyModified(string nodeId, string linkedToNode, string nodeValue)
    {
      if (_applyStyle)
      {
        SetNodeStyleModified(nodeId);
      }
      if (!string.IsNullOrEmpty(linkedToNode))
      {
        SetTextNode(nodeId, nodeValue);
      }
    }

    /// <summary>
    /// Re-applying the theme is what makes the new class visible in the view.
    /// </summary>
    private void SetNodeStyleModified(string nodeId)
    {
      BTTreeNode nodeToStyle = _nodeCollection.GetNode(nodeId);
      nodeToStyle.NodeClass = "NodeModified";
      SafeApplyTheme();
    }

    /// <summary>
    /// The call does nothing unless applyCounting is set. The node is styled as modified only when
    /// both applyStyle and isModified are true.
    /// </summary>
    public void DynamicNodeCountChanged_EventHandler(string nodeId, int count, bool isModified)
    {
      if (!_applyCounting)
      {
        return;
      }

      if (_applyStyle)
      {
        if (isModified)
        {
          SetNodeStyleModified(nodeId);
        }
      }
      SetTextNodeWithCounting(nodeId, count);
    }

    /// <summary>
    /// Flags are OR-ed onto Regular. For example, bold plus underline gives Bold|Underline, and all
    /// false gives Regular.
    /// </summary>
    private FontStyle CreateFontStyle(bool bold, bool italic, bool underline)
    {
      FontStyle fontStyle = FontStyle.Regular;
      if (bold)
      {
        fontStyle |= FontStyle.Bold;
      }
      if (italic)
      {
        fontStyle |= FontStyle.Italic;
      }
      if (underline)
      {
        fontStyle |= FontStyle.Underline;
      }
      return fontStyle;
    }

    /// <summary>
    /// Severities are applied in order: valid, then warning, then error, then blocking. A later one
    /// overwrites an earlier one on the same node.
    /// </summary>
    private void SetNodeStyleFromProjectValidity(ProjectValidity prjVal, Hashtable htLeafNodeIDs)
    {
      //default style
      foreach (var item in _nodeCollection.GetRowListOfNodes())
      {
        item.NodeClass = "NodeValid";
      }

      //warning style
      foreach (var warningItem in prjVal.GetWarnings())
      {
        if (htLeafNodeIDs.ContainsKey(warningItem.Leaf))
        {
          foreach (var item in htLeafNodeIDs[warningItem.Leaf] as List<string>)
          {
            var node = _nodeCollection.GetNode(item);
            node.NodeClass = "NodeWarning";
          }
        }
      }

      //error style
      foreach (var errorItem in prjVal.GetErrors())
      {
        if (htLeafNodeIDs.ContainsKey(errorItem.Leaf))
        {
          foreach (var item in htLeafNodeIDs[errorItem.Leaf] as List<string>)
          {
            var node = _nodeCollection.GetNode(item);
            node.NodeClass = "NodeNotValid";
          }
        }
      }

      //blocking style
      foreach (var blockingItem in prjVal.GetBlocking())
      {
        if (htLeafNodeIDs.ContainsKey(blockingItem.Leaf))
        {
          foreach (var item in htLeafNodeIDs[blockingItem.Leaf] as List<string>)
          {
            var node = _nodeCollection.GetNode(item);
            node.NodeClass = "NodeNotValid";
          }
        }
      }

      SafeApplyTheme();
    }

    /// <summary>
    /// UpdateModel reads this map, so it has to be set before ValidationPerformed is called.
    /// </summary>
    public void SetLeafNodeIdsMapping(Hashtable htLeafNodeIDs)
    {
      _htLeafNodeIDs = htLeafNodeIDs;
    }

    public void SelectNode(BTTreeTreeNode selectedNode)
    {
      _bttreeInst.SelectNode(selectedNode);
    }

    public void SelectNode()
    {
      SelectNode(_selectedNode);
    }

    /// <summary>
    /// When the node belongs to a linked category, the new text is also announced through
    /// LinkedNodeTextChanged together with that category.
    /// </summary>
    public void SetTextNode(string nodeId, string nodeText)
    {
      BTTreeTreeNode node = _nodeCollection.GetNode(nodeId);
      _bttreeInst.SetTextNode(node, nodeText);

      if (!string.IsNullOrEmpty(node.LinkedCategory) && LinkedNodeTextChanged != null)
      {
        LinkedNodeTextChanged(this.Id, node.LinkedCategory, nodeText);
      }
    }

    /// <summary>
    /// An unknown id is ignored. With TextId "Items", count 0 shows "Items" and count 4 shows
    /// "Items (4)".
    /// </summary>
    internal void SetTextNodeWithCounting(string nodeId, int count)
    {
      BTTreeTreeNode node = _nodeCollection.GetNode(nodeId);
      if (node != null)
      {
        node.Count = count;
        SetTextNode(nodeId, node.GetNodeDescription());
      }
    }

    /// <summary>
    /// GetAffectedNodes returns the node, plus its descendants when extendToChild is true.
    /// </summary>
    public bool SetFontColor(string nodeId, Color color, bool extendToChild)
    {
      List<BTTreeTreeNode> listOfNodes = _nodeCollection.GetAffectedNodes(nodeId, extendToChild);
      return _bttreeInst.SetFontColor(listOfNodes, color);
    }

    /// <summary>
    /// Linked nodes keep their current text, because their text comes through SetTextNode from the
    /// linked side.
    /// </summary>
    public void ResetNodeStyleToDefault()
    {
      List<BTTreeTreeNode> listNode = _nodeCollection.GetRowListOfNodes();
      foreach (var nodeToRedefStyle in listNode)
      {
        nodeToRedefStyle.NodeClass = BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE;
        if (!nodeToRedefStyle.isLinked)
        {
          nodeToRedefStyle.Text = nodeToRedefStyle.GetNodeDescription();
        }
      }

      SafeApplyTheme();
    }

    public void SetNodeValid(string nodeId, bool valid)
    {
      var node = _nodeCollection.GetNode(nodeId);

      if (!valid)
      {
        node.NodeClass = "NodeNotValid";
      }
      else
      {
        node.NodeClass = BTTREE_XML_ATTRIBUTE_CLASS_DEFAULT_VALUE;
      }

      SafeApplyTheme();
    }

    public bool SetFontStyle(string nodeId, bool bold, bool italic, bool underline, bool extendToChild)
    {
      List<BTTreeTreeNode> listOfNodes = _nodeCollection.GetAffectedNodes(nodeId, extendToChild);
      return _bttreeInst.SetFontStyle(listOfNodes, CreateFontStyle(bold, italic, underline));
    }

    public bool SetFontSize(string nodeId, float size, bool extendToChild)
    {
      List<BTTreeTreeNode> listOfNodes = _nodeCollection.GetAffectedNodes(nodeId, extendToChild);
      return _bttreeInst.SetFontSize(listOfNodes, size);
    }

    public bool RemoveNode(string nodeId)
    {
      BTTreeTreeNode nodeToRmv = _nodeCollection.GetNode(nodeId);
      return _bttreeInst.RemoveNode(nodeToRmv);
    }

    /// <summary>
    /// Returns true only when _selectedNode was replaced by the first visible root. It returns
    /// false when the selection is kept, or when nothing is visible, in which case a warning is
    /// shown. The view's selection itself is not changed here.
    /// </summary>
    public bool SetNodesStatus(List<GUIItemStatus> nodesStatus)
    {
      bool forceSelection = false;
      _nodeCollection.UpdateNodeStatus(nodesStatus);

      //Check if nodeSelected isn't valid anymore so reset selection to first voice of menu visible, otherwise no visible voice is selected
      if (_selectedNode == null || !_selectedNode.Visible)
      {
        _selectedNode = _nodeCollection.GetFirstVisibleRootNode();
        forceSelection = true;
      }

      if (_selectedNode == null)
      {
        MessageBox.Show(null, Localize.GetString("noNodeSelected"), Localize.GetString("noNodeSelected.Caption"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
        return false;
      }

      return forceSelection;
    }

    /// <summary>
    /// Images are released for this caller id first, then across the whole images resource manager.
    /// Handlers are unhooked before _bttreeInst is nulled, because UnAssignEventHandlers skips the
    /// work when it is null.
    /// </summary>
    public override void Dispose()
    {
      BTUtil.SafeDisposeImages(_callerId);
      global::BTTree.Images.ResourceManager.ReleaseAllResources();
      UnAssignEventHandlers();
      // Free resources of the user control of BTTree
      if (_bttreeInst != null)
      {
        _bttreeInst.UnInit();
        _bttreeInst = null;
      }
    }

    private void UnAssignEventHandlers()
    {
      if (_bttreeInst == null)
      {
        return;
      }
      _bttreeInst.NodeSelected -= BTTreeNodeSelected;
    }

    private void CollectException(Exception ex)
    {
      RaiseErrorCollectedEvent(this, ex);
    }

    /// <summary>
    /// Every node is reset to NodeValid, then validity items for this component and for the
    /// rules-validator owner are applied as warnings, then errors, then blockings. A leaf that has
    /// both a warning and an error ends as NodeNotValid.
    /// </summary>
    private void UpdateModel(ProjectValidityGroup prjValidityGroup)
    {
      _nodeCollection.SetClassToAllNodes("NodeValid");
      // Validity is gathered for this component's id together with the rules validator's own result.
      var selectedIds = new int[2] { Id, ProjectValidityUtility.SVM_OWNER_ID };
      List<ProjectValidity> prjvalList = ProjectValidityUtility.GetProjectsValidityFromIds(prjValidityGroup, selectedIds);

      List<ValidityItem> warnings = ProjectValidityUtility.GetValidityItemBySeverity(prjvalList, Severity.WARN);
      List<ValidityItem> errors = ProjectValidityUtility.GetValidityItemBySeverity(prjvalList, Severity.ERROR);
      List<ValidityItem> blockings = ProjectValidityUtility.GetValidityItemBySeverity(prjvalList, Severity.BLOCKING);

      SetNodesClassFromValidityItemList(warnings, "NodeWarning");
      SetNodesClassFromValidityItemList(errors, "NodeNotValid");
      SetNodesClassFromValidityItemList(blockings, "NodeNotValid");
    }

    /// <summary>
    /// From a worker thread it calls itself again on the control's thread and waits, because Invoke
    /// blocks. On the UI thread it re-applies the theme. The arguments are only forwarded.
    /// </summary>
    internal void SafeUpdateBTTreeGraphic(ProjectValidityGroup prjValidityGroup, bool updateGraphic)
    {
      if (_bttreeInst.InvokeRequired)
      {
        var d = new SafeUpdateBTTreeGraphicCallBack(SafeUpdateBTTreeGraphic);
        _bttreeInst.Invoke(d, prjValidityGroup, updateGraphic);
      }
      else
      {
        _bttreeInst.ApplyTheme();
      }
    }

    /// <summary>
    /// Marshals to the control's thread in the same way, so the node-class setters can be called
    /// from any thread.
    /// </summary>
    internal void SafeApplyTheme()
    {
      if (_bttreeInst.InvokeRequired)
      {
        var d = new SafeApplyThemeCallback(SafeApplyTheme);
        _bttreeInst.Invoke(d);
      }
      else
      {
        _bttreeInst.ApplyTheme();
      }
    }

    /// <summary>
    /// Leaves missing from the map are skipped. Each id found in the map is looked up in
    /// _nodeCollection and given newClass.
    /// </summary>
    private void SetNodesClassFromValidityItemList(List<ValidityItem> validityItemList, string newClass)
    {
      validityItemList.ForEach(item =>
      {
        if (_htLeafNodeIDs.ContainsKey(item.Leaf))
        {
          List<string> list = _htLeafNodeIDs[item.Leaf] as List<string>;
          list.ForEach((nodeid) =>
          {
            BTTreeTreeNode node = _nodeCollection.GetNode(nodeid);
            node.NodeClass = newClass;
          });
        }
      });
    }

    #endregion

    #region IFilterable interface

    public bool IsFilterable()
    {
      return _filterable;
    }

    public void SetFilterable(bool filterable)
    {
      _filterable = filterable;
    }

    /// <summary>
    /// Returns SetNodesStatus's result, true when the selection had to be moved to the first
    /// visible root.
    /// </summary>
    public bool Filter(List<GUIItemStatus> itemStatus)
    {
      return SetNodesStatus(itemStatus);
    }

    #endregion

    #region ILanguageChangeable interface

    /// <summary>
    /// Replaces the shared resource managers, then refreshes the text of non-linked nodes between
    /// BeginUpdate and EndUpdateAndRefresh, so the view redraws once.
    /// </summary>
    public void ChangeLanguage(string langCode, TxtResourceManager newMasterRes)
    {
      // change resource manager
      Localize.Master = newMasterRes;
      Localize.BttreeResourceManager = BTTreeUtility.GetResourceManager(langCode);
      ((BTResourceManager)Localize.BttreeResourceManager).TextID = _textId;

      // update GUI
      _bttreeInst.BeginUpdate();
      foreach (BTTreeTreeNode node in _nodeCollection.GetRowListOfNodes())
      {
        if (!node.isLinked)
        {
          _bttreeInst.SetTextNode(node);
        }
      }
      _bttreeInst.EndUpdateAndRefresh();
    }

    #endregion

    #region ILinkable interface

    public int? GetLinkedComponentId()
    {
      return _linkedManagerId;
    }

    public void SetLinkedComponentId(int? linkedComponentId)
    {
      _linkedManagerId = linkedComponentId;
    }

    /// <summary>
    /// Objects that are not strings are ignored. A string selects the node with that id with events
    /// muted.
    /// </summary>
    public void SetSelectedObject(object obj)
    {
      if (obj is string)
      {
        SetSelectedNode(obj as string, false);
      }
    }

    #endregion

    #region IManageValidationResult members

    /// <summary>
    /// Always returns null.
    /// </summary>
    public object ValidityItemDoubleClicked(ValidityItem item)
    {
      return null;
    }

    /// <summary>
    /// The model is always updated. The theme is re-applied to the view only when updateGraphic is
    /// true.
    /// </summary>
    public void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic)
    {
      UpdateModel(projectValidityGroup);

      if (updateGraphic)
      {
        SafeUpdateBTTreeGraphic(projectValidityGroup, updateGraphic);
      }
    }

    #endregion

    public override void Redraw()
    {
      base.Redraw();
      SafeApplyTheme();
    }
  }
}

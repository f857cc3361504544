/*
 * Hosts a parameter editor that reads its settings and entity model from an XML parameters file,
 * shows them in a container holding a dynamic-node grid and a property grid, and keeps an attached
 * project XML in step with edits. The constructor stores paths and resources, Init builds the
 * model, the two grid managers and their event wiring, and SetProjectXml then loads a project into
 * the model and writes dynamic nodes back. Grid edits flow through private handlers that update
 * the model and the project XML and raise this component's events to the host. Validation results
 * reset entity statuses and redraw, marshalling onto the UI thread when needed. Most members
 * dereference the model and grid managers without null checks, so they expect Init to have
 * completed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;

using CalraVia.Core;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.Exceptions;
using CalraVia.Core.SDCCore;
using CalraVia.Core.SDCCore.Interfaces;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;
using CalraVia.GalviVex.Gui;
using CalraVia.GalviVex.Parser;
using CalraVia.GalviVex.Utility;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Events;

namespace CalraVia.GalviVex
{
	/// <summary>
	/// Implements the host interfaces by delegating to the model, the two grid managers and the
	/// optional scenario editor manager; the component Id inherited from the base is attached to
	/// every event raised to the host.
	/// </summary>
	public class GalviVexManager : SDCComponent, ILocalizable, IFilterable, IUpdatable, ILanguageChangeable, ILinkable, IManageProject, IWaiting, IManageValidationResult {

		#region fields

		/// <summary>
		/// Prefix of the random image-container id built in the constructor.
		/// </summary>
		private const string APPLICATION_NAME = "GalviVex";

		/// <summary>
		/// Backing delegate for DynamicNodeCountChanged; held as a field so the class can test it
		/// for null and invoke it directly.
		/// </summary>
		private DynamicNodeCountChangedEventHandler _dynamicNodeCountChangedEvent;

		private LinkedPropertyValueChangedEventHandler _linkedValuesChangedEvent;

		private PropertyModifiedEventHandler _propertyModifiedEvent;

		/// <summary>
		/// Built by InitModel, replaced on each call, and set to null by Dispose.
		/// </summary>
		private Model.Entities _modelInstance;

		/// <summary>
		/// Created in the constructor and shared by the parser and both grid managers.
		/// </summary>
		private PGImagesContainer _imageContainer;

		
		/// <summary>
		/// Container control returned by TheControl; null before Init and after Dispose.
		/// </summary>
		private GalviVex.Gui.GalviVex _paramMgrInstance;

		private DynamicNodeGridManager _dynamicGridManager;

		private PropertyGridManager _propertyGridManager;

		private EditorScenarioManager _editorScenarioManager;

		/// <summary>
		/// Entity the property grid keeps focus on when drawing; set by the last modified parameter
		/// and cleared on a node change, a full Draw or an Update.
		/// </summary>
		private ModelEntity _selectedEntity;

		/// <summary>
		/// First set from the root of the parameters file in Init, then by ChangeSelectedNode or
		/// SetSelectedObject.
		/// </summary>
		private string _selectedNode;

		private string _brand;

		private string _xmlParametersPath;

		private string _exchangeFolder;

		/// <summary>
		/// Null means no project is attached; ExistsProject tests exactly this.
		/// </summary>
		private System.Xml.XmlDocument _projectXml;

		private bool _linkedToBTTree;

		private bool _localizeTag;

		private string _basePath;

		private string _tmpMhzPath;

		private string _mhzPath;

		private bool _showHelp;

		private bool _canReorderTabs;

		private bool _applyStyle;

		private bool _filterable;

		private bool _updatable;

		private int? _linkedManagerId;

		private Logger _myLogger;

		/// <summary>
		/// Passed to the Entities constructor, so strings set before Init reach the new model;
		/// later changes are pushed by SetLocalizationString.
		/// </summary>
		private List<string> _localizationStrings;
		#endregion fields

		/// <summary>
		/// Explicit accessors route subscriptions onto the private field, which the private methods
		/// invoke after a null check.
		/// </summary>
		public event DynamicNodeCountChangedEventHandler DynamicNodeCountChanged {
			add { _dynamicNodeCountChangedEvent += value; }
			remove { _dynamicNodeCountChangedEvent -= value; }
		}

		public event LinkedPropertyValueChangedEventHandler LinkedPropertyChanged {
			add { _linkedValuesChangedEvent += value; }
			remove { _linkedValuesChangedEvent -= value; }
		}

		public event PropertyModifiedEventHandler PropertyModified {
			add { _propertyModifiedEvent += value; }
			remove { _propertyModifiedEvent -= value; }
		}
		#region public members

		/// <summary>
		/// Initializes Manager instance.
		/// </summary>
		public override void Init() {
			// Any failure is logged and reported through CollectException instead of thrown; a
			// non-BTException is replaced by a generic localized BTException, so the original
			// detail survives only in the log.
			try {
				bool filterable, updatable;

				// Fills the filter and update flags, the first selected node and the display
				// options from the root of the parameters file before the model or grids are
				// built.
				XMLParametersParser.InitRootNodeParameters(
					_xmlParametersPath,
					out filterable,
					out updatable,
					out _selectedNode,
					out _localizeTag,
					out _linkedToBTTree,
					out _canReorderTabs,
					out _showHelp,
					out _applyStyle);
				SetFilterable(filterable);
				SetUpdatable(updatable);

				Log("[GalviVexManager][Init] Dopo XMLParametersParser.InitRootNodeParameters");
				// Must run before the PropertyGridManager is constructed, because that manager
				// takes the model instance.
				InitModel();

				// Crea il container.
				_paramMgrInstance = new GalviVex.Gui.GalviVex();
				_dynamicGridManager = new DynamicNodeGridManager(_imageContainer, _showHelp, _canReorderTabs);
				_propertyGridManager = new PropertyGridManager(_modelInstance,
				                                               _imageContainer,
				                                               _showHelp,
				                                               _applyStyle);
				// The dynamic grid is added before the property grid; SetControlVisibility later
				// shows exactly one of them.
				_paramMgrInstance.AddControl(_dynamicGridManager.GetControl());
				_paramMgrInstance.AddControl(_propertyGridManager.GetControl());

				// The theme is applied only when a theme parser was passed to the constructor.
				if (GalviVexUtility.ThemeParser != null) {
					GalviVexUtility.ThemeParser.ApplyTheme(_paramMgrInstance);
				}
				// Handlers are wired last, once both grid managers exist.
				AssignEventHandlers();
			} catch (Exception ex) {
				LogException("[GalviVexManager][Init]", ex);
				if (ex is BTException) {
					CollectException(ex);
				} else {
					CollectException(new BTException(Localize.GetString("err.UnableInitParametersManager")));
				}
			}
		}
		#endregion

		#region private members
		/// <summary>
		/// Effettua il parsing del file xml passato in ingresso, e attraverso
		/// esso crea la lista dei parametri.
		/// </summary>
		private void InitModel() {
			// A fresh model is created with the localization strings set so far.
			_modelInstance = new Entities(_localizationStrings);

			XMLParametersParser.ParseXMLParametersFile(_modelInstance,
			                                           _imageContainer,
			                                           _xmlParametersPath,
			                                           _exchangeFolder,
			                                           _linkedToBTTree,
			                                           _localizeTag);

			Log("[GalviVexManager][InitModel]");

			//Inizializzo il manager per visualizzare il programmatore di scenario
			Parameter editorScenarioParameter = _modelInstance.GetEditorScenarioParameter();

			// The scenario editor manager exists only when the model has a scenario parameter;
			// otherwise it stays null and the members that check it do nothing.
			if (editorScenarioParameter != null) {
				_editorScenarioManager = new EditorScenarioManager(
					_tmpMhzPath,
					_mhzPath,
					GalviVexUtility.ApplicationName,
					_brand);
				_editorScenarioManager.LogExceptionRequired += new CalraVia.GalviVex.LogExceptionRequiredEventHandler(_editorScenarioManager_LogExceptionRequired);
				_editorScenarioManager.LogRequired += new CalraVia.GalviVex.LogRequiredEventHandler(_editorScenarioManager_LogRequired);

				//...assegno il parametro associato
				_editorScenarioManager.SetParameter(editorScenarioParameter);
				//...assegno l'handler all'evento di chiusura
				_editorScenarioManager.EditorScenarioClosed +=
					new EditorScenarioClosedEventHandler(
						mgr_EditorScenarioClosed);
			}
		}

		/// <summary>
		/// Reports the entity count of each dynamic node with isModified false, so after a project
		/// load subscribers learn the counts without the project being marked changed.
		/// </summary>
		private void ForceDynamicNodeCount() {
			foreach (DynamicNode node in _modelInstance.GetAllDynamicNodes()) {
				if (_dynamicNodeCountChangedEvent != null) {
					_dynamicNodeCountChangedEvent(
						Id,
						node.NodeId,
						node.GetNumberOfEntities(),
						false);
				}
			}
		}
		
		/// <summary>
		/// Pushes each linked parameter's current value to subscribers, keyed by its linked node
		/// id; does nothing when nobody subscribed.
		/// </summary>
		private void UpdateLinkedValues() {
			if (_linkedValuesChangedEvent == null) {
				return;
			}
			_modelInstance.GetAllLinkedParameters().ForEach(p => {
                _linkedValuesChangedEvent(Id, p.LinkedNodeId, p.Value);
            });
		}

		/// <summary>
		/// Rebuilds the plugin of each plugin entity, then re-applies its value, so plugin texts
		/// follow the new language.
		/// </summary>
		private void ChangePluginLanguage() {
			_modelInstance.GetEntities(ModelEntityType.Plugin).ForEach(ntt => {
                ntt.Plugin = PluginManager.CreatePlugin(ntt);
                PluginManager.SetPluginValue(ntt);
            });
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Gets the container control.
		/// </summary>
		/// <value>The control.</value>
		public override UserControl TheControl {
			// Null before Init has run and after Dispose.
			get { return this._paramMgrInstance; }
		}
		#endregion


		/// <summary>
		/// Settings assigned to GalviVexUtility and Localize are static, so the values of the last
		/// constructed manager apply to every instance in the process.
		/// </summary>
		public GalviVexManager(BTThemeParser themeParser,
		                                  string brandCode,
		                                  string applicationName,
		                                  string basePath,
		                                  string exchangeFolder,
		                                  string mhzPath,
		                                  string tmpMhzPath,
		                                  TxtResourceManager rm,
		                                  string xmlParametersPath,
		                                  string langCode,
		                                  bool textId,
		                                  int logLevel,
		                                  Logger logger)
			: base() {

			GalviVexUtility.ThemeParser = themeParser;
			GalviVexUtility.LangCode = langCode;
			GalviVexUtility.TextId = textId;
			GalviVexUtility.LogLevel = logLevel;

			this._brand = brandCode;

			GalviVexUtility.ApplicationName = applicationName;

			this._basePath = basePath;

			this._exchangeFolder = exchangeFolder;

			this._tmpMhzPath = tmpMhzPath;

			this._mhzPath = mhzPath;

			this._myLogger = logger;
			
			// The parameters path is taken relative to basePath; Path.Combine returns
			// xmlParametersPath unchanged when it is already rooted.
			this._xmlParametersPath = System.IO.Path.Combine(basePath,
										     xmlParametersPath);

			//Construction of the container.
			string containerId = string.Format("{0}_{1}",
			                                     APPLICATION_NAME,
			                                     new Random().Next().ToString());
			// The id is the prefix, an underscore and a non-negative random integer, for example
			// "GalviVex_1804289383", so separate instances get distinct containers in practice
			// though a clash is not excluded.
			_imageContainer = new PGImagesContainer(containerId, _basePath);

			Localize.Master = rm;

			// The cast requires the resource manager returned for the language to be a
			// BTResourceManager, or an InvalidCastException is thrown.
			Localize.GalviVexResourceManager = GalviVexUtility.GetResourceManager(langCode);
            ((BTResourceManager)Localize.GalviVexResourceManager).TextID = GalviVexUtility.TextId;
            
        }

		/// <summary>
		/// Mirrors AssignEventHandlers; removal works because a new delegate for the same method on
		/// the same instance compares equal, so both lists must be kept in step.
		/// </summary>
		private void UnAssignEventHandlers() {
		
			if (_propertyGridManager!=null) {
				_propertyGridManager.ParameterModified -= new CalraVia.GalviVex.Managers.ParameterModifiedEventHandler(_propertyGridManager_ParameterModifiedEvent);
				_propertyGridManager.ErrorCollected -= new CalraVia.Core.SDCCore.SDCErrorCollectedEventHandler(_propertyGridManager_ErrorCollected);
				_propertyGridManager.EditorScenarioRequested -= new CalraVia.GalviVex.Managers.EditorScenarioRequestedEventHandler(_propertyGridManager_EditorScenarioRequested);
			} 
			if (_dynamicGridManager!=null) {
				_dynamicGridManager.SaveDynamicNode -= new CalraVia.GalviVex.Managers.SaveDynamicNode(_dynamicGridManager_SaveDynamicNode);
				_dynamicGridManager.DynamicNodeCountChanged -= new CalraVia.GalviVex.Managers.DynamicNodeCountChangedEventHandlerInternal(_dynamicGridManager_DynamicNodeCountChanged);
				_dynamicGridManager.ValidationRequired -= new CalraVia.GalviVex.Managers.ValidationRequired_Internal(_dynamicGridManager_ValidationRequired);
				_dynamicGridManager.ProjectModified -= new EventHandler(_dynamicGridManager_ProjectModified);
				_dynamicGridManager.PropertyAdded -= new CalraVia.GalviVex.Managers.PropertyAddedCallback(_dynamicGridManager_PropertyAdded);
				_dynamicGridManager.PropertyModified -= new CalraVia.GalviVex.Managers.PropertyModifiedCallback(_dynamicGridManager_PropertyModified);
				_dynamicGridManager.FormalCheckRequired -= new CalraVia.GalviVex.Managers.FormalCheckRequiredEventHandler(_dynamicGridManager_FormalCheckRequired);
				_dynamicGridManager.LogRequired -= new CalraVia.GalviVex.LogRequiredEventHandler(_dynamicGridManager_LogRequired);
				_dynamicGridManager.LogExceptionRequired -= new CalraVia.GalviVex.LogExceptionRequiredEventHandler(_dynamicGridManager_LogExceptionRequired);
			}
		}

		/// <summary>
		/// Assegna gli EventHandler necessari.
		/// </summary>
		private void AssignEventHandlers() {
			//PropertyGridManager
			if (_propertyGridManager!=null) {
				// Grid errors are forwarded to the host through CollectException.
				_propertyGridManager.ErrorCollected += new CalraVia.Core.SDCCore.SDCErrorCollectedEventHandler(_propertyGridManager_ErrorCollected);
				_propertyGridManager.ParameterModified += new CalraVia.GalviVex.Managers.ParameterModifiedEventHandler(_propertyGridManager_ParameterModifiedEvent);
				_propertyGridManager.EditorScenarioRequested += new CalraVia.GalviVex.Managers.EditorScenarioRequestedEventHandler(_propertyGridManager_EditorScenarioRequested);
			} 
			if (_dynamicGridManager != null) {
				// Dynamic-node saves, counts, checks, edits and log requests from the dynamic grid
				// are all routed back into this manager.
				_dynamicGridManager.SaveDynamicNode += new CalraVia.GalviVex.Managers.SaveDynamicNode(_dynamicGridManager_SaveDynamicNode);
				_dynamicGridManager.DynamicNodeCountChanged += new CalraVia.GalviVex.Managers.DynamicNodeCountChangedEventHandlerInternal(_dynamicGridManager_DynamicNodeCountChanged);
				_dynamicGridManager.ValidationRequired += new CalraVia.GalviVex.Managers.ValidationRequired_Internal(_dynamicGridManager_ValidationRequired);
				_dynamicGridManager.ProjectModified += new EventHandler(_dynamicGridManager_ProjectModified);
				_dynamicGridManager.PropertyAdded += new CalraVia.GalviVex.Managers.PropertyAddedCallback(_dynamicGridManager_PropertyAdded);
				_dynamicGridManager.PropertyModified += new CalraVia.GalviVex.Managers.PropertyModifiedCallback(_dynamicGridManager_PropertyModified);
				_dynamicGridManager.FormalCheckRequired += new CalraVia.GalviVex.Managers.FormalCheckRequiredEventHandler(_dynamicGridManager_FormalCheckRequired);
				_dynamicGridManager.LogRequired += new CalraVia.GalviVex.LogRequiredEventHandler(_dynamicGridManager_LogRequired);
				_dynamicGridManager.LogExceptionRequired += new CalraVia.GalviVex.LogExceptionRequiredEventHandler(_dynamicGridManager_LogExceptionRequired);
			}
		}

		/// <summary>
		/// Opens the scenario editor for the requested parameter; this path expects the editor
		/// manager to exist, which holds only when the model had a scenario parameter at Init.
		/// </summary>
		private void _propertyGridManager_EditorScenarioRequested(Parameter p) {
			//...carico il programmatore di scenario
			_editorScenarioManager.SetParameter(p);
			_editorScenarioManager.ShowEditorScenario();
		}

		private void mgr_EditorScenarioClosed(Parameter p) {
			try {
				// Copies the editor's result into the parameter, then treats it exactly like a
				// grid edit; failures are reported to the host rather than thrown.
				p.SetEditorScenarioValue();
				_propertyGridManager_ParameterModifiedEvent(p);
			} catch (Exception ex) {
				CollectException(ex);
			}
		}

		private void _editorScenarioManager_LogRequired(object sender, string message) {
			Log(message);
		}

		private void _editorScenarioManager_LogExceptionRequired(object sender, string sourceDescription, Exception ex) {
			LogException(sourceDescription, ex);
		}

		public void ExportCSV(string defaultPath) {
			// Without a scenario-editor parameter there is no scenario to export.
			if (_editorScenarioManager != null) {
				_editorScenarioManager.MakeCSV(defaultPath);
			}
		}	

		private void _propertyGridManager_ErrorCollected(object sender, Exception exception) {
			CollectException(exception);
		}

		/// <summary>
		/// Central path for a parameter edit; every step below runs in order for each change coming
		/// from the property grid or the scenario editor.
		/// </summary>
		private void _propertyGridManager_ParameterModifiedEvent(Parameter parameter) {
			//...setto il flag "Modified" a true
			parameter.Modified = true;

			// Events triggered by this parameter run before the formal check and before the value
			// is written to the project XML.
			_propertyGridManager.ExecEventsByOrigin(parameter, _projectXml);

			ValidityItem item;
			// The check result is stored on the parameter so the grid and GetCustomErrors can show
			// it.
			ValidatorManager.DoFormalCheck(parameter, parameter.Value, _localizationStrings, out item);
			parameter.FormalValidity= item;

			// Remembered so that a later redraw of this node keeps focus on the edited parameter.
			_selectedEntity = parameter;

			string nodeId = _modelInstance.GetNodeIdByParameterId(parameter.Id);

			if (ExistsProject()) {
				// The project XML is updated only when a project is attached; otherwise only the
				// model holds the new value.
				XMLConfParser.SetLeaf(_projectXml, parameter.Leaf, parameter.Value);
			} 
			// Alert "someone" that a parameter has changed value (i.e. Devices Configurator)
			if (_propertyModifiedEvent != null) {
				_propertyModifiedEvent(Id,
				                       nodeId,
				                       parameter.LinkedNodeId,
				                       parameter.Value);
			}
			// Computed parameters are refreshed after every edit, before the host is told the
			// project changed.
			ComputedParametersUtils.FillComputedParameters(_modelInstance);
			RaiseProjectModified();
		}

		//DynamicNodeGrid EVENT handling

		private void _dynamicGridManager_LogRequired(object sender, string message) {
			Log(message);
		}

		private void _dynamicGridManager_LogExceptionRequired(object sender, string sourceDescription, Exception ex) {
			LogException(sourceDescription, ex);
		}

		void _dynamicGridManager_ProjectModified(object sender, EventArgs args) {
			RaiseProjectModified();
		}

		/// <summary>
		/// Returns the check result and its validity item; setEntityStatus is passed through
		/// unchanged.
		/// </summary>
		bool _dynamicGridManager_FormalCheckRequired(ModelEntity ntt, object value, out ValidityItem item, bool setEntityStatus) {
			return ValidatorManager.DoFormalCheck(ntt, value, _modelInstance.LocalizationStrings, out item, setEntityStatus);
		}

		void _dynamicGridManager_ValidationRequired() {
		}

		/// <summary>
		/// Forwards the grid's count with this component's Id added in front.
		/// </summary>
		void _dynamicGridManager_DynamicNodeCountChanged(string nodeId, int count, bool isModified) {
			if (_dynamicNodeCountChangedEvent != null) {
				_dynamicNodeCountChangedEvent(Id, nodeId, count, isModified);
			}
		}

		/// <summary>
		/// Serializes the whole dynamic node into its DataSource leaf; the save is dropped when no
		/// project is attached.
		/// </summary>
		void _dynamicGridManager_SaveDynamicNode(DynamicNode node) {
			if (!ExistsProject()) {
				return;
			}
			XMLConfParser.SetLeaf(_projectXml, node.DataSource, node.ToXml());
		}

		void _dynamicGridManager_PropertyModified(GridCellEntity cell) {
			ExecEventsForDynamicEntities(cell);
		}

		/// <summary>
		/// Runs the events of each cell of a newly added row, in the order the row lists them.
		/// </summary>
		void _dynamicGridManager_PropertyAdded(GridEntity row) {
			foreach (GridCellEntity cell in row.Entities) {
				ExecEventsForDynamicEntities(cell);			
			}
		}

		/// <summary>
		/// Esegue tutti gli eventi associati ad un certo parametro
		/// </summary>
		/// <param name="cell"></param>
		private void ExecEventsForDynamicEntities(GridCellEntity cell) {
			// Events are found by entity type id, key and entity id and run against the model and
			// the project XML, which may be null.
			EventsManager.ExecByOrigin(cell.Model.EntityTypeId, cell.Model.Key, cell.EntityId, _modelInstance, _projectXml);
		}
		/// <summary>
		/// Log message if a Logger is configured
		/// </summary>
		/// <param name="message">the message string</param>
		private void Log(string message) {
			if (_myLogger != null)
				_myLogger.Log(message);
		}
		private void Log(string message, object arg) {
			if (_myLogger != null)
				_myLogger.Log(message, arg);
		}
		/// <summary>
		/// Log exception if a Logger is configured
		/// </summary>
		/// <param name="sourceDescription">sourceDescription string</param>
		/// <param name="ex">the Exception</param>
		private void LogException(string sourceDescription, Exception ex) {
			if (_myLogger != null)
				_myLogger.LogException(sourceDescription, ex);
		}
		/// <summary>
		/// Visualizza il grid corretto (PropertyGrid o AdvancedDataGrid),
		/// in base al parametro rilevato come input.
		/// </summary>
		/// <param name="isDynamic">TRUE, se è un DynamicNode da visualizzare sul AdvancedDataGrid</param>
		private void SetControlVisibility(bool isDynamic) {
			// Exactly one of the two grids is visible after each call.
			_dynamicGridManager.SetVisibility(isDynamic);
			_propertyGridManager.SetVisibility(!isDynamic);
		}

		/// <summary>
		/// Mev#17475
		/// </summary>
		/// <param name="idCategory"></param>
		/// <param name="value"></param>
		public void SetCategoryText(string idCategory, string value) {
			// Updates the category tag in the model and the text shown by the property grid.
			_modelInstance.GetCategory(idCategory).Tag = value;
			_propertyGridManager.SetCategoryText(idCategory, value);
		}

		/// <summary>
		/// Only a change of node clears the selected entity, so reselecting the same node keeps the
		/// focused parameter; the tab page selection is reset either way by Draw.
		/// </summary>
		private void ChangeSelectedNode(string nodeId) {
			//...mi segno la selezione dell'ultima Node...
			if (!_selectedNode.Equals(nodeId)) {
				_selectedEntity = null;
				_selectedNode = nodeId;
			}

			Draw(nodeId, true);
		}

		public void TreeNodeSelected(string nodeId, TreeViewEventArgs e) {
			ChangeSelectedNode(nodeId);
		}

		/// <summary>
		/// Returns the node shown for the item, or an empty string when the leaf maps to no node or
		/// to no parameter.
		/// </summary>
		public string RedrawFromValidityItem(ValidityItem item) {
			string nodeId = _modelInstance.GetFirstNodeIdFromLeaf(item.Leaf);
			//Se non ho gestione di nodo esco dalla funzione
			if (string.IsNullOrEmpty(nodeId)) {
				return string.Empty;
			}

			Node node = _modelInstance.GetNode(nodeId);
			bool isDynamic = node is DynamicNode;
			if (isDynamic) {
				DynamicNode dynamicNode = _modelInstance.GetDynamicNode(nodeId);
				PMTabPage tabPg = null;
				if (item.ItemId != null) {
					// ItemId must parse as an integer entity id, for example "12" selects the tab
					// page of entity 12; a non-numeric id throws FormatException.
					tabPg = dynamicNode.GetTabPageFromEntityId(int.Parse(item.ItemId));
				}
				ChangeSelectedNode(nodeId);
				if (tabPg != null) {
					// The tab page is set after ChangeSelectedNode because that call's Draw resets
					// the selected tab page.
					_dynamicGridManager.SetTabPageSelected(tabPg);
				}

				return nodeId;
			} else {
				//...now follows the rule FIRST  
				List<Parameter> par = _modelInstance.GetLeafParameters(item.Leaf);
				
				if (par == null || par.Count == 0) {
					return string.Empty;
				}

				// When a leaf feeds several parameters, the first one is used.
				Parameter param = par[0];
				
				// The node is re-derived from that parameter, so it can differ from the first node
				// found for the leaf.
				nodeId = _modelInstance.GetNodeIdByParameterId(param.Id);
				ChangeSelectedNode(nodeId);
				_propertyGridManager.SetFocusOnAPropertyOfPropertyGrid(param.Id);

				return nodeId;
			}
		}

		/// <summary>
		/// Returns the model's result; Filter delegates here.
		/// </summary>
		public bool SetEntityVisibility(List<GUIItemStatus> nodes) {
			return _modelInstance.UpdateEntityVisibility(nodes, _selectedNode);
		}

		/// <summary>
		/// Errors reach the host through the base class event instead of being thrown.
		/// </summary>
		private void CollectException(Exception ex) {
			RaiseErrorCollectedEvent(this, ex);
		}

		/// <summary>
		/// Ridisegna l'ultimo nodo selezionato.
		/// </summary>
		public override void Draw() {
			// Unlike Redraw, a full Draw drops the focused entity.
			_selectedEntity = null;
			Draw(_selectedNode, false);
		}

		public override void Redraw() {
			base.Redraw();
			Draw(_selectedNode, false);
		}

		/// <summary>
		/// Disegna un node.
		/// </summary>
		/// <param name="nodeId">Id del node da disegnare.</param>
		/// <returns>Vero se aprrtiene ad un DynamicNode.</returns>
		private bool Draw(string nodeId, bool clearNeeded) {
			// Set on node changes, so a previous tab page selection does not carry over to another
			// node.
			if (clearNeeded) {
				_dynamicGridManager.ResetSelectedTabPage();
			}

			// An id that matches no dynamic node, including a null result, takes the property grid
			// path.
			Node node = _modelInstance.GetNode(nodeId);
			bool isDynamic = (node is DynamicNode);

			if (isDynamic) {
				_dynamicGridManager.Draw(_modelInstance.GetDynamicNode(nodeId));
			} else {
				_propertyGridManager.Draw(nodeId, _selectedEntity);
			}

			SetControlVisibility(isDynamic);

			return isDynamic;
		}
		/// <summary>
		/// Update the state of EntityVisibilty from 
		/// </summary>
		/// <param name="prjValidityGroup"></param>
		private void UpdateModel(ProjectValidityGroup prjValidityGroup) {
			// Statuses are cleared first, so only items from this component's Id and from
			// SVM_OWNER_ID leave a mark on entities.
			_modelInstance.ResetEntitiesStatus();
			// <= MEV#43587 - Creare il validity checter delle modifiche al progetto per tabella

			// MEV#46140 - Validazione engineering maschera centrali
			//Create the array of the Ids for the IDs that are takes into account from GalviVex
			int[] ids = new int[] {
				Id,
				ProjectValidityUtility.SVM_OWNER_ID
			};
			//Get a compacted list of project validity from these Ids
			List<ProjectValidity> projectsValidity = ProjectValidityUtility.GetProjectsValidityFromIds(prjValidityGroup, ids);
			//Get a list of the validity item from this list of project validity
			List<ValidityItem> validityItems = ProjectValidityUtility.GetValidityItems(projectsValidity);
			//For each of the validity item Set to the correct entity the visibıbility
			validityItems.ForEach(item => _modelInstance.SetLinkedEntitiesStatus(item));
		}

		/// <summary>
		/// Lets SafeUpdateParametersManagerGraphic invoke itself on the UI thread.
		/// </summary>
		private delegate void
			SafeUpdateParametersManagerGraphicCallBack(
			ProjectValidityGroup prjValidity);

		/// <summary>
		/// Update the Windows Forms graphic if the validation was started by the call of Validation() Method.
		/// </summary>
		/// <param name="prjValidityGroup"></param>
		private void SafeUpdateParametersManagerGraphic(
				ProjectValidityGroup prjValidityGroup) {
			// When any control needs marshalling, the same method is re-entered through Invoke; on
			// the UI thread that call finds no invoke required and draws.
			if (GetInvokeRequired()) {
				SafeUpdateParametersManagerGraphicCallBack cb = new SafeUpdateParametersManagerGraphicCallBack(SafeUpdateParametersManagerGraphic);

				bool invokeSucceded = false;

				// Retries while the container has its handle; exceptions (for example a handle torn
				// down mid-call) are swallowed and the loop checks again. A container with no handle
				// (closed or disposed) takes no call, so the loop ends and the next Draw shows the
				// model that UpdateModel has set.
				while (!invokeSucceded && _paramMgrInstance != null && _paramMgrInstance.IsHandleCreated) {

					try {
						if (_paramMgrInstance.IsHandleCreated) {
							_paramMgrInstance.Invoke(cb, new object[] { prjValidityGroup });

							invokeSucceded = true;

						}
					} catch (Exception) {
					}
				}

			} else {

				// Redraws the current node and keeps the focused entity, showing the statuses set
				// by UpdateModel.
				Draw(_selectedNode, false);
			}
		}

		private bool GetInvokeRequired() {
			// True when either grid or the container reports a call from a thread other than the
			// one owning it.
			return _dynamicGridManager.GetInvokeRequired() ||
					_propertyGridManager.GetInvokeRequired() ||
					_paramMgrInstance.InvokeRequired ||
					_paramMgrInstance.GetInvokeRequired();
		}

		public Hashtable GetLeafNodeIdsMapping() {
			return _modelInstance.HLeafNodeIds;
		}

		/// <summary>
		/// Handlers are removed first so the grids cannot call back into this manager during
		/// teardown; the container, grids, editor manager, model and image container are then
		/// released in that order.
		/// </summary>
		public override void Dispose() {

			UnAssignEventHandlers();

			if (_paramMgrInstance!=null) {
				_paramMgrInstance.Dispose();
				_paramMgrInstance = null;
			}

			if (_propertyGridManager!=null) {
				_propertyGridManager.Dispose();
				_propertyGridManager = null;
			}

			if (_dynamicGridManager!=null) {
				_dynamicGridManager.Dispose();
				_dynamicGridManager = null;
			}

			DisposeEditorScenarioManager();

			if (_modelInstance!=null) {
				_modelInstance.Dispose();
				_modelInstance = null;
			}

			//Container
			_imageContainer.Dispose();
			// Forces a full garbage collection after the release.
			GC.Collect();
		}

		/// <summary>
		/// The editor manager is disposed before its handlers are detached, and the field is then
		/// cleared so later calls skip it.
		/// </summary>
		private void DisposeEditorScenarioManager() {
			//EditorScenarioManager
			if (_editorScenarioManager != null) {
				_editorScenarioManager.Dispose();
				_editorScenarioManager.EditorScenarioClosed -= new EditorScenarioClosedEventHandler(mgr_EditorScenarioClosed);
				_editorScenarioManager.LogExceptionRequired -= new CalraVia.GalviVex.LogExceptionRequiredEventHandler(_editorScenarioManager_LogExceptionRequired);
				_editorScenarioManager.LogRequired-=new CalraVia.GalviVex.LogRequiredEventHandler(_editorScenarioManager_LogRequired);
				_editorScenarioManager = null;
			}
		}

		/// <summary>
		/// Passes this component's Id and the current project XML, which may be null.
		/// </summary>
		private void RaiseProjectModified() {
			//MEV #28567
			//Il progetto è stato modificato, va notificato a chi usa il componente
			//che il progetto è stato modificato
			if (ProjectModified != null) {
				ProjectModified(this, Id, _projectXml);
			}
		}

		/// <summary>
		/// Forwarded only when a scenario editor manager exists; otherwise the call does nothing.
		/// </summary>
		public void Set61KOSysAddress(string sysAddress) {
			if (_editorScenarioManager != null)
				_editorScenarioManager.Set61KoSysAddress(sysAddress);
		}

		public void Reset61KOSysAddress() {
			if (_editorScenarioManager!=null)
				_editorScenarioManager.Reset61KoSysAddress();
		}

		#region ILocalizable Members

		public List<string> GetLocalizationString() {
			return _localizationStrings;
		}

		public void SetLocalizationString(List<string> locStrings) {
			// Stored for the next InitModel and pushed into the current model when one exists.
			_localizationStrings = locStrings;

			if (_modelInstance != null)
				_modelInstance.LocalizationStrings = locStrings;
		}

		#endregion

		#region IFilterable Members

		public bool IsFilterable() {
			return _filterable;
		}

		public void SetFilterable(bool filterable) {
			this._filterable = filterable;
		}

		public bool Filter(List<GUIItemStatus> itemStatus) {
			return SetEntityVisibility(itemStatus);
		}

		#endregion

		#region IUpdatable Members

		public void SetUpdatable(bool updatable) {
			this._updatable = updatable;
		}

		public bool IsUpdatable() {
			return _updatable;
		}

		/// <summary>
		/// Clears the focused entity, then redraws only when the model reports a change and the
		/// caller asked for a redraw.
		/// </summary>
		public void Update(System.Collections.Hashtable values, bool needRedraw) {
			this._selectedEntity = null;

			if (_modelInstance.ParameterValuesUpdate(values, _selectedNode)) {
				if (needRedraw) {
					Draw(_selectedNode, false);
				}
			}
		}

		#endregion

		#region ILanguageChangeable Members

		/// <summary>
		/// Resource managers are switched before the model, grid, parameter descriptions and
		/// plugins are refreshed, so each refresh reads the new language; the final Draw drops the
		/// focused entity.
		/// </summary>
		public void ChangeLanguage(string langCode, TxtResourceManager newMasterRes) {
			//Impostiamo la lingua per tutte le risorse
			GalviVexUtility.LangCode = langCode;
			Localize.GalviVexResourceManager = GalviVexUtility.GetResourceManager(langCode);
			((BTResourceManager)Localize.GalviVexResourceManager).TextID = GalviVexUtility.TextId;

			Localize.Master = newMasterRes;

			//Inviamo la notifica all'intero modello
			_modelInstance.ChangeLanguage();

			//DynamicNodeGridManager
			_dynamicGridManager.ChangeLanguage();
			
			//Aggiorna le label dei parametri
			_modelInstance.FillLeafParametersDescriptionHT();

			//Invalida i plugin da aggiornare alla lingua (Mev 17230)
			ChangePluginLanguage();

			//Aggiorniamo il grid..
			Draw();
		}
		#endregion

		#region ILinkable Members

		public int? GetLinkedComponentId() {
			return this._linkedManagerId;
		}

		public void SetLinkedComponentId(int? linkedComponentId) {
			this._linkedManagerId = linkedComponentId;
		}

		/// <summary>
		/// Non-string objects are ignored; the stored node is changed without redrawing.
		/// </summary>
		public void SetSelectedObject(object obj) {
			string nodeId = obj as string;
			if (nodeId == null) {
				return;
			}

			this._selectedNode = nodeId;
		}
		#endregion

		#region IManageProject Members

		/// <summary>
		/// MEV #28567 - Viene aggiunto il componente che notifica quando il progetto è stato modificato
		/// </summary>
		public event ProjectModifiedEventHandler ProjectModified;

		public bool ExistsProject() {
			return _projectXml != null;
		}

		public Hashtable GetLeafDescription() {
			return _modelInstance.HLeafParametersDescription;
		}

		public void SetProjectXml(XmlDocument projectXml, SetProjectXmlAction action) {
			// The model is cleared even when the new project is null, so detaching a project drops
			// the values loaded from it.
			_modelInstance.Clear();

			_projectXml = projectXml;
			if (ExistsProject()) {
				//Parso il progetto X estrarre le caratteristiche del Project
				XMLConfParser.ReadAll(_modelInstance, _projectXml);
				//Aggiorna la variabile globale "prog.scenario"
				_modelInstance.UpdateEditorScenarioParameterValue();

				List<DynamicNode> dynamicNodes = _modelInstance.GetAllDynamicNodes();
				// Each dynamic node is written back into its DataSource leaf right after reading,
				// so the project XML matches the model's serialized form.
				dynamicNodes.ForEach(node => XMLConfParser.SetLeaf(_projectXml, node.DataSource, node.ToXml()));
			}

			//Inizializziamo i plugin
			PluginManager.InitPluginsUtility(_modelInstance);

			//...do i file di ingresso
			ValidatorManager.DoFormalChecks(_modelInstance);

			// Init events run with the project XML, which may be null.
			_propertyGridManager.ExecAllInit(_projectXml);

			ComputedParametersUtils.FillComputedParameters(_modelInstance);

			// Counts are reported last with isModified false, followed by linked values.
			ForceDynamicNodeCount();

			UpdateLinkedValues();
		}

		/// <summary>
		/// Restituisce il numero del nodo (DynamicNode) o la label del parametro a cui fa riferimento il validityItem
		/// </summary>
		/// <param name="vItem">Gestione di un item di validazione</param>
		/// <param name="nodeId">Id del nodo (DynamicNode) o la stringa one_Translation del parametro </param>
		/// <returns></returns>
		public bool DoesManageValidityItem(ValidityItem vItem, out object nodeId) {
			// False for a null item, a null leaf or no model; true only when the leaf appears in
			// the model's leaf-to-node table, with nodeId set to its first node.
			nodeId = null;
			if (vItem == null || vItem.Leaf == null || _modelInstance == null) {
				return false;
			}

			if (_modelInstance.HLeafNodeIds.ContainsKey(vItem.Leaf)) {
				nodeId = _modelInstance.GetFirstNodeIdFromLeaf(vItem.Leaf);
				return true;
			}

			return false;
		}
		#endregion

		#region IManageValidationResult Members

		public ProjectValidity GetCustomErrors() {
			// Formal errors from the model are grouped under this component's Id.
			return _modelInstance.GetAllFormalErrors(Id);
		}
		#endregion

		#region IWaiting Members

		public void StartWait() {
			// The wait cursor covers the container, and the property grid gets its own wait state.
			_paramMgrInstance.UseWaitCursor = true;
			_propertyGridManager.StartWait();
		}

		public void StopWait() {
			_paramMgrInstance.UseWaitCursor = false;
			_propertyGridManager.EndWait();
		}

		#endregion

		#region IManageValidationResult Members

		public object ValidityItemDoubleClicked(ValidityItem item) {
			return RedrawFromValidityItem(item);
		}

		/// <summary>
		/// The model statuses are always updated; the controls are redrawn only when updateGraphic
		/// is set.
		/// </summary>
		public void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic) {
			UpdateModel(projectValidityGroup);

			if (updateGraphic) {
				SafeUpdateParametersManagerGraphic(projectValidityGroup);
			}
		}

		#endregion
	}
}

/*
 * Hosts a set of pluggable components grouped into steps, which are read from an XML step
 * description, and shows them as a single step, tabs or a wizard. The constructor stores settings,
 * sets the shared localization resources, creates the control, step and component managers, and
 * subscribes to the step and component managers. InitComponent must run next: it builds one
 * component per control model, runs each step's data exchange, merges leaf descriptions and picks
 * the layout. A page change asks TrySavingRequired first, then GoToStep stops the old step's
 * components, switches step, starts and draws the new ones. Component events are routed to other
 * components through the step manager's subscriber lists or by current step, or are re-raised to
 * the host, and most public calls act only on the current step.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Linq;

using System.Windows.Forms;

using CalraVia.Core;
using CalraVia.Core.Resources;
using CalraVia.Core.Exceptions;
using CalraVia.Core.SDCCore;

using CalraVia.SDC.Manager;
using CalraVia.SDC.Gui;
using CalraVia.SDC.Model;

using CalraVia.GUIMasterCommon;
using CalraVia.SDC.Utility;
using CalraVia.SDC.Localization;
using System.Xml;

using CalraVia.BTTree.Manager;
using CalraVia.BTTree.Model;
using CalraVia.GalviVex;
using CalraVia.Core.SDCCore.Interfaces;
using CalraVia.BTTree.Factory;
using CalraVia.GalviVex.Factory;
using CalraVia.Core.Validation;
using CalraVia.Core.Logging;
using CalraVia.GUI.Template.v2;
using CalraVia.BTGUI;
using CalraVia.Core.Validation.ProjectsValidity;
using ProjectModifiedEventHandler = CalraVia.Core.SDCCore.Interfaces.ProjectModifiedEventHandler;

namespace CalraVia.SDC
{
    /// <summary>
    /// Module plugged into the GUI master; it overrides the base ErrorCollected event so that
    /// errors from the step and component managers reach the host through CollectExceptions.
    /// </summary>
    public class SDCManager : GUIMasterModule
    {
        // events
        public override event ErrorCollectedEventHandler ErrorCollected;
        /// <summary>
        /// Raised before a page change; when it has no subscriber TrySavingProject returns true and
        /// the change goes ahead.
        /// </summary>
        public event TrySaveRequiredEventHandler TrySavingRequired;
        /// <summary>
        /// Answers components' UpdateRequested; while nothing is subscribed, components receive
        /// null.
        /// </summary>
        public event GetDataForControlEventHandler GetDataForControlEvent;
        /// <summary>
        /// Re-raised from the component manager's ProjectModified with the same sender, manager id
        /// and project XML.
        /// </summary>
        public event ProjectModifiedEventHandler ProjectModified;

        // privates members
        private StepManager _stepManager;
        /// <summary>
        /// Registry of all created components; most lookups filter it by step id or by interface.
        /// </summary>
        private SDCComponentManager _componentManager;
        private SDCControlManager _controlManager;
        /// <summary>
        /// Created only for the Tab and Wizard styles, so it stays null in SingleStep layout and
        /// before InitComponent; callers check it for null.
        /// </summary>
        private NavigationManager _navigationManager;

        private ProjectValidity _actualProjectValidity;
        /// <summary>
        /// Absolute path of the step description, built in the constructor from the base path.
        /// </summary>
        private String _xmlSDCPath;

        /// <summary>
        /// Leaf descriptions merged across all steps; null until InitComponent has run.
        /// </summary>
        private Hashtable _htLeafDescription;

        public SDCControl Sdc { get { return this._controlManager.Sdc; } }
        internal XmlDocument PlantXml { get; set; }
        /// <summary>
        /// Applied to each ILocalizable component at creation when already set, and to existing
        /// ones by SetLocalizationStrings.
        /// </summary>
        public List<string> LocalizationStrings { get; set; }
        private string _langCode;
        private bool _textId;
        private int _logLevel;
        private string _brand;
        private string _applicationName;
        private string _basePath;
        private string _mhzPath;
        private string _tmpMhzPath;
        private string _exchangeFolder;
        private Logger _myLogger;


        #region Constructor

        /// <summary>
        /// Only stores settings and builds the managers; no component exists until InitComponent,
        /// and the stored brand, paths, language and log settings are handed to the factories in
        /// CreateSDCComponent.
        /// </summary>
        public SDCManager(BTThemeParser themeParser, string brand, string applicationName, string basePath, string exchangeFolder, string mhzPath, string tmpMhzPath, TxtResourceManager rm, string xmlSDCPath, string langCode, bool textId, int logLevel, Logger logger)
        {
            // The theme parser is kept in a static slot of SDCUtility, which several factories
            // receive in CreateSDCComponent.
            SDCUtility.TP = themeParser;
            this._myLogger = logger;
            this._langCode = langCode;
            this._brand = brand;
            this._textId = textId;
            this._logLevel = logLevel;
            this._applicationName = applicationName;
            this._basePath = basePath;
            this._exchangeFolder = exchangeFolder;
            this._mhzPath = mhzPath;
            this._tmpMhzPath = tmpMhzPath;
            this.PlantXml = null;

            this.LocalizationStrings = null;

            // Path.Combine joins the two parts, e.g. base "C:\app" and "sdc.xml" give
            // "C:\app\sdc.xml"; if xmlSDCPath is already rooted it is returned unchanged.
            this._xmlSDCPath = Path.Combine(this._basePath, xmlSDCPath);

            // Localize members are static, so these resources are shared by every SDCManager and a
            // later instance or ChangeLanguage replaces them for all.
            Localize.Master = rm;
            Localize.SdcResourceManager = SDCUtility.GetResourceManager(langCode);

            this._controlManager = new SDCControlManager(new SDCControl());
            // The step manager is built from the absolute XML path; it supplies the step list,
            // style, controls and subscriber lists used below.
            this._stepManager = new StepManager(this._xmlSDCPath);
            this._componentManager = new SDCComponentManager();

            // Subscribing here, before InitComponent, lets errors raised while components are
            // created and initialised reach CollectExceptions.
            AssignEventHandlerToStepManager();
            AssignEventHandlerToComponentManager();
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Order matters: components must exist before each step's data exchange, and the layout is
        /// set last because tab and wizard navigation is built from the full step list.
        /// </summary>
        public void InitComponent()
        {
            _myLogger.Log("[SDCManager][InitComponent]");
            // Init all SDC controls
            InitAllSDCControls(this._stepManager.GetAllControls());

            // A fresh table on each call, so calling InitComponent again does not keep
            // descriptions from an earlier run.
            _htLeafDescription = new Hashtable();

            // Steps are visited in StepList order; for each, data exchange runs first, then that
            // step's leaf descriptions are merged into the table collected so far.
            this._stepManager.StepList.ForEach(step =>
            {
                this._componentManager.DoDataExchange(step.Id);

                // The merge result replaces the field, so the table grows step by step; with two
                // steps it holds step one's entries merged with step two's.
                _htLeafDescription = SDCUtility.
                    MergeLeafDescriptionHashtable(_htLeafDescription,
                    this._componentManager.GetLeafDescriptionsByStep(step.Id));
            });

            // Throws NotImplementedException for a style outside SingleStep, Tab and Wizard.
            SetSDCLayout();
        }

        /// <summary>
        /// Builds, registers and initialises one component per control model across all steps, then
        /// links components once every one exists.
        /// </summary>
        private void InitAllSDCControls(List<SDCControlModel> controlList)
        {
            controlList.ForEach(ctrl =>
            {
                SDCComponent component = CreateSDCComponent(ctrl);

                // The component is registered before Init so it is already known to the component
                // manager during its own initialisation.
                this._componentManager.Add(component);

                // Writes the runtime id back into the model so the control model and its component
                // can be matched later.
                ctrl.ComponentId = component.Id;
                component.StepId = ctrl.StepId;

                // Localization strings are pushed only if they were set before InitComponent;
                // otherwise SetLocalizationStrings delivers them later.
                if (component is ILocalizable && LocalizationStrings != null)
                {
                    (component as ILocalizable).SetLocalizationString(this.LocalizationStrings);
                }

                component.Init();
            });

            // Run after the loop so that links between components can resolve to any step's
            // components, given the full list of step ids.
            this._componentManager.SetLinkedManagers(this._stepManager.GetStepIdList());
        }


        /// <summary>
        /// Forwards to ProjectModified with sender, manager id and XML; the
        /// mustCheckProjectValidity flag is not passed on.
        /// </summary>
        void Manager_ProjectModified(object sender, int managerId, XmlDocument projectXml, bool mustCheckProjectValidity)
        {
            if (this.ProjectModified != null)
            {
                this.ProjectModified(sender, managerId, projectXml);
            }
        }

        /// <summary>
        /// Stores the strings for components created later and pushes them at once to every
        /// ILocalizable component already registered, in all steps.
        /// </summary>
        public void SetLocalizationStrings(List<string> locStrings)
        {
            this.LocalizationStrings = locStrings;
            this._componentManager.GetAllLocalizableSDCComponents().ForEach(component =>
                {
                    component.SetLocalizationString(this.LocalizationStrings);
                });

        }

        /// <summary>
        /// Calls Redraw only on the current step's components; components of other steps are left
        /// as they are.
        /// </summary>
        public void ReDraw()
        {
            int currentStepId = this._stepManager.CurrentStep.Id;

            List<SDCComponent> comp = this._componentManager.GetAllSDCComponentsByStep(currentStepId);
            comp.ForEach(mgr =>
                {
                    mgr.Redraw();
                });
        }

        /// <summary>
        /// Also called from the PageChanging handler after the save check; index is a step
        /// position, not a step id.
        /// </summary>
        public void GoToStep(int index)
        {
            // Stopped while CurrentStep still points at the old step, so only the components being
            // left are stopped.
            StopComponents();

            // After the switch CurrentStep is the new step, so StartComponents starts the
            // components being entered.
            this._stepManager.GoToStep(index);

            StartComponents();

            // Read again after the switch so the draw loop and the layout use the new step.
            int currentStepId = this._stepManager.CurrentStep.Id;

            List<SDCComponent> comp = this._componentManager.GetAllSDCComponentsByStep(currentStepId);

            bool btnGuiFound = false;
            // Every component of the step is drawn; the flag records whether any of them is a
            // BTGUIManager.
            comp.ForEach(mgr =>
            {
                if (mgr is BTGUIManager) btnGuiFound = true;

                mgr.Draw();
            });

            if (this._navigationManager != null)
            {
                // The inner BTGUI buttons are shown only on steps holding a BTGUIManager; in
                // SingleStep layout there is no navigation manager and this is skipped.
                this._navigationManager.SetBTGUIButtonsVisibility(btnGuiFound);
            }
            // The new step's control is placed into the layout after its components have been
            // drawn.
            this._controlManager.AddControlStepToLayout(this._stepManager.CurrentStep, this._componentManager);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Chooses layout from the style read from the step description; only Tab and Wizard create
        /// a navigation manager.
        /// </summary>
        private void SetSDCLayout()
        {
            switch (this._stepManager.Style)
            {
                case SDCStyle.SingleStep:
                    this._controlManager.SetSingleStepLayout();
                    break;
                case SDCStyle.Tab:
                    SetTabLayout();
                    break;
                case SDCStyle.Wizard:
                    SetWizardLayout();
                    break;
                default:
                    throw new NotImplementedException();
            }
        }

        private void SetTabLayout()
        {
            // Handlers are attached before the navigation manager is handed to the control
            // manager, so page changes and inner button clicks are already routed here when the
            // layout is built.
            this._navigationManager = new NavigationManager(SDCStyle.Tab, this._stepManager.StepList);
            AssignEventHandlerToNavigationManager();

            this._controlManager.SetTabLayout(this._navigationManager);
        }

        private void SetWizardLayout()
        {
            this._navigationManager = new NavigationManager(SDCStyle.Wizard, this._stepManager.StepList);
            AssignEventHandlerToNavigationManager();

            this._controlManager.SetWizardLayout(this._navigationManager);
        }

        /// <summary>
        /// Maps a control model to a component through the factory for its control type; each
        /// factory takes its own set of stored settings plus the model's Configuration.
        /// </summary>
        private SDCComponent CreateSDCComponent(SDCControlModel ctrl)
        {
            SDCComponent component = null;
            switch (ctrl.ControlType)
            {
                case SDCControlType.GalviVex:
                    component = new GalviVexFactory().GetSDCComponent(
                        SDCUtility.TP,
                        this._brand,
                        this._applicationName,
                        this._basePath,
                        this._exchangeFolder,
                        this._mhzPath,
                        this._tmpMhzPath,
                        Localize.Master,
                        ctrl.Configuration,
                        _langCode,
                        _textId,
                        _logLevel,
                        _myLogger);
                    break;
                case SDCControlType.BTTree:                    
                    component = new BTTreeFactory().GetSDCComponent(
                        SDCUtility.TP,
                        this._brand,
                        this._basePath,
                        Localize.Master,
                        ctrl.Configuration,
                        _langCode,
                        _textId);
                    break;
                case SDCControlType.BTGUI:
                    component = new BTGUIFactory().GetSDCComponent(this._brand,
                        this._applicationName,
                        this._basePath,
                        Localize.Master,
                        ctrl.Configuration,
                        _langCode,
                        _textId,
                        _logLevel);
                    break;
                case SDCControlType.MyTestComponent:
                    component = new SDCComponentTest.MySDCComponentFactory().GetSDCComponent(
                        this._basePath,
                        ctrl.Configuration);
                    break;
                case SDCControlType.BTCurveRendering:
                    component = new CurveRenderingFactory().GetSDCComponent(ctrl.Configuration);
                    break;
                case SDCControlType.AddressBook:
                    component = new AddressBookFactory().GetSDCComponent(
                        this._brand,
                        this._applicationName,
                        this._basePath,
                        Localize.Master,
                        ctrl.Configuration,
                        _langCode,
                        _textId,
                        this._myLogger,
                        SDCUtility.TP);
                    break;
                case SDCControlType.RingTones:
                    component = new RingTonesFactory().GetSDCComponent(
                        this._basePath,
                        this._langCode,
                        ctrl.Configuration,
                        this._exchangeFolder,
                        SDCUtility.TP);
                    break;
                default:
                    // An unknown control type throws a localized BTException, so the lines below
                    // never see a null component.
                    throw new BTException(Localize.GetString("err.NotManagedComponent"));                    
            }
            // The id comes from the control model; subscriber id lists from the step manager are
            // resolved to components through GetComponents by this id.
            component.Id = ctrl.Id;
            component.StepId = ctrl.StepId;
            return component;
        }

        /// <summary>
        /// Returns the live table, not a copy; null before InitComponent.
        /// </summary>
        public Hashtable GetLeafDescriptionMapping()
        {
            return this._htLeafDescription;
        }

        /// <summary>
        /// Only the first BTTree of the current step is reset; nothing happens if the step has
        /// none.
        /// </summary>
        public void ResetNodeStyleToDefault()
        {
            int currentStepId = this._stepManager.CurrentStep.Id;

            BTTreeManager bttreeMgr = this._componentManager.GetFirstBTTreeOfStep(currentStepId);

            if (bttreeMgr == null) return;

            bttreeMgr.ResetNodeStyleToDefault();
        }

        /// <summary>
        /// The null checks make this a no-op after Dispose; only components that report running are
        /// stopped.
        /// </summary>
        public void StopComponents()
        {
            if (_stepManager != null && _componentManager != null)
            {
                int currentStepId = _stepManager.CurrentStep.Id;
                _componentManager.GetAllStartStopComponentsByStep(currentStepId).ForEach(mgr =>
                {
                    if (mgr.IsRunning())
                        mgr.Stop();
                });
            }
        }

        /// <summary>
        /// Mirrors StopComponents for the current step: only components not yet running are
        /// started.
        /// </summary>
        public void StartComponents()
        {
            if (_stepManager != null && _componentManager != null)
            {
                int currentStepId = _stepManager.CurrentStep.Id;
                _componentManager.GetAllStartStopComponentsByStep(currentStepId).ForEach(mgr =>
                {
                    if (!mgr.IsRunning())
                        mgr.Start();
                });
            }
        }

        /// <summary>
        /// Empty body: a save notification currently causes no action here.
        /// </summary>
        public void ProjectSaved()
        {
            
        }

        /// <summary>
        /// Exports from the first GalviVexManager of the current step only; returns silently when
        /// the step has none.
        /// </summary>
        public void ExportCSV(string defaultPath)
        {
            int currentstepId = this._stepManager.CurrentStep.Id;

            GalviVexManager parMgr = this._componentManager.GetFirstParametersManagerOfStep(currentstepId);
            if (parMgr == null) return;

            parMgr.ExportCSV(defaultPath);
        }

        /// <summary>
        /// Every updatable component receives the values, in any step; isInStep tells each one
        /// whether it belongs to the current step.
        /// </summary>
        public void UpdateValues(Hashtable htValues)
        {
            _componentManager.GetAllUpdatableSDCComponents().ForEach(mgr =>
            {
                bool isInStep = this._componentManager.IsComponentInStep(mgr, _stepManager.CurrentStep.Id);
                (mgr as IUpdatable).Update(htValues, isInStep);
            });
        }

        /// <summary>
        /// Asks each project-managing component in turn; null answers are skipped, so the list is
        /// empty when no component reports errors.
        /// </summary>
        public List<ProjectValidity> GetCustomErrors()
        {
            List<ProjectValidity> prjValList = new List<ProjectValidity>();
            _componentManager.GetAllComponentThatManageProject().ForEach(mgr =>
            {
                ProjectValidity prjVal = (mgr as IManageProject).GetCustomErrors();
                if (prjVal != null) prjValList.Add(prjVal);
            });

            return prjValList;
        }

        /// <summary>
        /// Looks for the component that handles the item in the current step first, and only if
        /// none does there, searches the other steps and navigates to the step that has one.
        /// </summary>
        public void ValidityItemDoubleClick(ValidityItem item)
        {
            object parentCont;
            SDCComponent component;

            int currentStepId = this._stepManager.CurrentStep.Id;

            bool valItemFound = this._componentManager.DoesStepManageValidityItem(currentStepId, item, out parentCont, out component);
            if (!valItemFound)
            {
                int stepId;
                // If no step handles the item the method returns without doing anything.
                if (!this._componentManager.GetStepThatManageValdityItem(item, out stepId, out parentCont, out component))
                {
                    return;
                }
                // The step id is converted to a position because navigation works by index.
                int stepIndex = this._stepManager.GetStepIndexFromStepId(stepId);
                this._navigationManager.GoToStep(stepIndex);
            }

            // The object the component selects for the item is forwarded to its linked component,
            // if it has one that is ILinkable, so both show the same selection.
            if (component is IManageValidationResult)
            {
                object selectedObject = (component as IManageValidationResult).ValidityItemDoubleClicked(item);

                if (component is ILinkable)
                {
                    ILinkable linkable = component as ILinkable;
                    if (linkable.GetLinkedComponentId().HasValue)
                    {
                        SDCComponent linkedComp = this._componentManager.GetComponent(linkable.GetLinkedComponentId().Value);
                        if (linkedComp is ILinkable)
                        {
                            (linkedComp as ILinkable).SetSelectedObject(selectedObject);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// With several subscribers the delegate returns the last subscriber's result; false
        /// cancels the pending page change.
        /// </summary>
        private bool TrySavingProject()
        {
            if (this.TrySavingRequired != null)
                return this.TrySavingRequired();
            else
                return true;
        }

        /// <summary>
        /// Pushes a project XML to every project-managing component in all steps, except the one
        /// whose Id equals managerNotInvolved.
        /// </summary>
        public void SetProjectXml(XmlDocument prj, int? managerNotInvolved, SetProjectXmlAction action)
        {
            List<SDCComponent> managers = _componentManager.GetAllComponentThatManageProject();
            // Returns early when no component manages the project.
            if (managers == null || managers.Count == 0) return;

            managers.ForEach(mgr =>
                {
                    // E.g. with managerNotInvolved 3 the component with Id 3 is skipped and all
                    // others are updated; with null every one is updated.
                    if (managerNotInvolved.HasValue)
                    {
                        if (managerNotInvolved.Value != mgr.Id)
                        {
                            (mgr as IManageProject).SetProjectXml(prj, action);
                        }
                    }
                    else
                    {
                        (mgr as IManageProject).SetProjectXml(prj, action);
                    }
                });
        }

        /// <summary>
        /// Applied to all parameters managers in all steps, not only the current step.
        /// </summary>
        public void Set61KOSysAddress(string sysAddress)
        {
            this._componentManager.GetAllParametersManagers().ForEach(parMgr =>
                {
                    parMgr.Set61KOSysAddress(sysAddress);
                });
        }

        /// <summary>
        /// Undoes Set61KOSysAddress on the same set of parameters managers.
        /// </summary>
        public void Reset61KOSysAddress()
        {
            this._componentManager.GetAllParametersManagers().ForEach(parMgr =>
                {
                    parMgr.Reset61KOSysAddress();
                });
        }

        /// <summary>
        /// Only waiting-capable components of the current step enter wait mode; a no-op after
        /// Dispose.
        /// </summary>
        public void StartWait()
        {
            if (this._componentManager != null && this._stepManager != null)
            {
                int currentStepId = this._stepManager.CurrentStep.Id;
                _componentManager.GetAllWaitingComponentsByStep(currentStepId).ForEach(manager =>
                {
                    manager.StartWait();
                });
            }
        }

        /// <summary>
        /// Ends wait mode for the same current-step components that StartWait reaches.
        /// </summary>
        public void EndWait()
        {
            if (this._componentManager != null && this._stepManager != null)
            {
                int currentStepId = this._stepManager.CurrentStep.Id;

                _componentManager.GetAllWaitingComponentsByStep(currentStepId).ForEach(manager =>
                {
                    manager.StopWait();
                });
            }
        }

        /// <summary>
        /// The static resources are replaced before components are notified, so components reading
        /// Localize during ChangeLanguage get the new language.
        /// </summary>
        public void ChangeLanguage(string langCode, TxtResourceManager newMasterRes)
        {
            Localize.Master = newMasterRes;
            Localize.SdcResourceManager = SDCUtility.GetResourceManager(langCode);

            this._componentManager.GetAllSDCComponentLanguageChangeable().ForEach(component =>
            {
                component.ChangeLanguage(langCode, newMasterRes);
            });
            
        }

        /// <summary>
        /// The same result goes to every validation-aware component; the flag is true for the
        /// current step's components and false for all others.
        /// </summary>
        public void ProjectValidated(ProjectValidityGroup val)
        {
            // send result to a sdc component
            int currentStepId = this._stepManager.CurrentStep.Id;

            List<SDCComponent> cmpToCheck =_componentManager.GetAllSDCComponentsByStep(currentStepId);
            SDCUtility.GetComponentsThatManagerValidation(cmpToCheck).ForEach(mgr =>
                {
                    mgr.ValidationPerformed(val, true);
                });

            List<SDCComponent> cmpToCheck2 = _componentManager.GetAllSDCComponentsExceptStep(currentStepId);
            SDCUtility.GetComponentsThatManagerValidation(cmpToCheck2).ForEach(mgr =>
                {
                    mgr.ValidationPerformed(val, false);
                });
        }

        /// <summary>
        /// Applies GUI item states to filterable components and redraws the current step's trees or
        /// parameters managers when a filter reports a change.
        /// </summary>
        public void SetGuiItemsStatus(List<GUIItemStatus> nodes)
        {
            bool parMgrNeedRedraw = false;
            bool bttreeNeedRedraw = false;
            int currentStepId = this._stepManager.CurrentStep.Id;

            List<SDCComponent> filterables = this._componentManager.GetAllFilterableSDCComponents();
            filterables.ForEach(component =>
                {
                    // Filter runs first in the condition, so every filterable component in every
                    // step is filtered; only a change in the current step sets a redraw flag.
                    if ((component as IFilterable).Filter(nodes) && this._componentManager.IsComponentInStep(component, currentStepId))
                    {
                        if (component is GalviVexManager)
                            parMgrNeedRedraw = true;
                        else if (component is BTTreeManager)
                            bttreeNeedRedraw = true;
                    }
                });

            // The BTTree branch is checked first, so when both flags are set only the BTTrees are
            // redrawn.
            if (bttreeNeedRedraw)
            {
                this._componentManager.GetBTTreesByStep(this._stepManager.CurrentStep.Id).ForEach(bttree =>
                    {
                        bttree.Draw();
                    });
            }
            else if (parMgrNeedRedraw)
            {
                this._componentManager.GetParametersManagersByStep(this._stepManager.CurrentStep.Id).ForEach(parmgr =>
                    {
                        parmgr.Draw();
                    });
            }
        }

        #endregion

        #region Private Methods


        #region Event Handlers
        private void AssignEventHandlerToStepManager()
        {
            _stepManager.ErrorCollected += new ErrorCollectedEventHandler(_stepManager_ErrorCollected);
        }

        /// <summary>
        /// Removal with a new delegate works because delegates compare equal when target and method
        /// match.
        /// </summary>
        private void UnassignEventHandlerToStepManager()
        {
            _stepManager.ErrorCollected -= new ErrorCollectedEventHandler(_stepManager_ErrorCollected);
        }
        
        private void AssignEventHandlerToComponentManager()
        {
            _componentManager.ButtonsStatusChanged += new BTGUIButtonsStatusChangedHandler(_componentManager_ButtonsStatusChanged);
            _componentManager.DynamicNodeCountChanged += new DynamicNodeCountChangedEventHandler(_componentManager_DynamicNodeCountChanged);
            _componentManager.ErrorCollected += new SDCErrorCollectedEventHandler(_componentManager_ErrorCollected);
            _componentManager.LinkedNodeTextChanged += new BTTreeLinkedNodeTextChanged(_componentManager_LinkedNodeTextChanged);
            _componentManager.LinkedPropertyChanged += new LinkedPropertyValueChangedEventHandler(_componentManager_LinkedPropertyChanged);
            _componentManager.NodeSelected += new BTTreeNodeSelected(_componentManager_NodeSelected);
            _componentManager.ProjectModified += new ProjectModifiedEventHandler(_componentManager_ProjectModified);
            _componentManager.ProjectValidationCompleted += new ProjectValidationCompletedHandler(_componentManager_ProjectValidationCompleted);
            _componentManager.PropertyModified += new PropertyModifiedEventHandler(_componentManager_PropertyModified);
            _componentManager.UpdateRequested += new GetDataForControlEventHandler(_componentManager_UpdateRequested);
        }

        /// <summary>
        /// Mirrors AssignEventHandlerToComponentManager handler for handler, so Dispose can detach
        /// all of them.
        /// </summary>
        private void UnassignEventHandlerToComponentManager()
        {
            _componentManager.ButtonsStatusChanged -= new BTGUIButtonsStatusChangedHandler(_componentManager_ButtonsStatusChanged);
            _componentManager.DynamicNodeCountChanged -= new DynamicNodeCountChangedEventHandler(_componentManager_DynamicNodeCountChanged);
            _componentManager.ErrorCollected -= new SDCErrorCollectedEventHandler(_componentManager_ErrorCollected);
            _componentManager.LinkedNodeTextChanged -= new BTTreeLinkedNodeTextChanged(_componentManager_LinkedNodeTextChanged);
            _componentManager.LinkedPropertyChanged -= new LinkedPropertyValueChangedEventHandler(_componentManager_LinkedPropertyChanged);
            _componentManager.NodeSelected -= new BTTreeNodeSelected(_componentManager_NodeSelected);
            _componentManager.ProjectModified -= new ProjectModifiedEventHandler(_componentManager_ProjectModified);
            _componentManager.ProjectValidationCompleted -= new ProjectValidationCompletedHandler(_componentManager_ProjectValidationCompleted);
            _componentManager.PropertyModified -= new PropertyModifiedEventHandler(_componentManager_PropertyModified);
            _componentManager.UpdateRequested -= new GetDataForControlEventHandler(_componentManager_UpdateRequested);
        }

        /// <summary>
        /// Passes the request up to the host; null when no one handles GetDataForControlEvent.
        /// </summary>
        private object _componentManager_UpdateRequested(object arg)
        {
            return (GetDataForControlEvent == null) ? null : GetDataForControlEvent(arg);
        }

        /// <summary>
        /// Routes a property change to the components the step manager lists as subscribers of this
        /// publisher for GalviVex_PropertyModified; only BTTreeManagers among them are notified.
        /// </summary>
        private void _componentManager_PropertyModified(int idPublisher, string nodeId, string linkedNode, string nodeValue)
        {
            List<int> managersId = this._stepManager.GetSubscribers(idPublisher, SDCMangedEvents.GalviVex_PropertyModified);

            List<BTTreeManager> btTreeManagers = this._componentManager.GetBTTreesFromSDCComponentList(this._componentManager.GetComponents(managersId));

            foreach (BTTreeManager btTreeMgr in btTreeManagers)
            {
                btTreeMgr.ParametersManager_PropertyModified(nodeId, linkedNode, nodeValue);
            }
        }

        void _componentManager_ProjectValidationCompleted(object sender, ProjectValidity value)
        {
        }

        /// <summary>
        /// Re-raised only when the host has subscribed.
        /// </summary>
        private void _componentManager_ProjectModified(object sender, int managerId, XmlDocument projectXml)
        {
            if (this.ProjectModified != null)
                this.ProjectModified(sender, managerId, projectXml);
        }

        /// <summary>
        /// Routes a tree selection to subscribers of the publisher for BTTree_NodeSelected; only
        /// parameters managers among them receive the node id and the event args.
        /// </summary>
        private void _componentManager_NodeSelected(int idPublisher, TreeViewEventArgs e)
        {
            List<GalviVexManager> mgrs =
                this._componentManager.GetParametersManagerFromSDCComponentList(
                this._componentManager.GetComponents(
                this._stepManager.GetSubscribers(idPublisher, SDCMangedEvents.BTTree_NodeSelected)));

            mgrs.ForEach(p =>
                {
                    p.TreeNodeSelected(((e.Node as BTTreeTreeNode).Id), e);
                });
        }

        /// <summary>
        /// Unlike the subscriber-based handlers, this reaches every BTTree of the current step; the
        /// publisher id is not used.
        /// </summary>
        private void _componentManager_LinkedPropertyChanged(int id, string linkedNode, string value)
        {
            this._componentManager.GetBTTreesByStep(this._stepManager.CurrentStep.Id).ForEach(p =>
                {
                    p.SetTextNode(linkedNode, value);
                });
        }

        /// <summary>
        /// Updates category text in every parameters manager of the current step; the publisher id
        /// is not used.
        /// </summary>
        private void _componentManager_LinkedNodeTextChanged(int id, string categoryId, string value)
        {
            _componentManager.GetParametersManagersByStep(this._stepManager.CurrentStep.Id).ForEach(parMgr =>
            {
                parMgr.SetCategoryText(categoryId, value);
            });
        }

        private void _componentManager_ErrorCollected(object sender, Exception exception)
        {
            CollectExceptions(sender, exception);
        }

        /// <summary>
        /// Resolves subscribers for BTParameterManager_DynamicNodeCountChanged and passes node id,
        /// count and modified flag to the BTTreeManagers among them.
        /// </summary>
        private void _componentManager_DynamicNodeCountChanged(int idPublischer, string nodeId, int count, bool ismodified)
        {
            this._componentManager.GetComponents(
                this._stepManager.GetSubscribers(idPublischer,
                SDCMangedEvents.BTParameterManager_DynamicNodeCountChanged)).ForEach(comp =>
                {
                    if (comp is BTTreeManager)
                    {
                        (comp as BTTreeManager).DynamicNodeCountChanged_EventHandler(nodeId, count, ismodified);
                    }
                });
        }

        /// <summary>
        /// Enable states are null-able per button; without a navigation manager the states are
        /// dropped.
        /// </summary>
        void _componentManager_ButtonsStatusChanged(object sender, bool? backEnabled, bool? aheadEnabled, bool? upEnabled, bool? downEnabled, bool? copyEnabled, bool? cutEnabled, bool? pasteEnabled)
        {
            if (this._navigationManager != null)
            {
                this._navigationManager.SetBTGUIButtonsEnabled(backEnabled, aheadEnabled, upEnabled, downEnabled, copyEnabled, cutEnabled, pasteEnabled);
            }
        }

        #region Navigation Manager Event Handlers
        /// <summary>
        /// Wires page changes and the seven inner BTGUI buttons;
        /// UnassignEventHandlerToNavigationManager must mirror this list.
        /// </summary>
        private void AssignEventHandlerToNavigationManager()
        {
            _navigationManager.PageChanging += new PageChangingEventHandler(_navigationManager_PageChanging);

            _navigationManager.BTNInnerBackClick += new EventHandler(_navigationManager_BTNInnerBackClick);
            _navigationManager.BTNInnerCutClick += new EventHandler(_navigationManager_BTNInnerCutClick);
            _navigationManager.BTNInnerMoveDownClick += new EventHandler(_navigationManager_BTNInnerMoveDownClick);
            _navigationManager.BTNInnerMoveUpClick += new EventHandler(_navigationManager_BTNInnerMoveUpClick);
            _navigationManager.BTNInnerNextClick += new EventHandler(_navigationManager_BTNInnerNextClick);
            _navigationManager.BTNInnerPasteClick += new EventHandler(_navigationManager_BTNInnerPasteClick);
            _navigationManager.BTNInnerCopyClick += new EventHandler(_navigationManager_BTNInnerCopyClick);
        }

        private void UnassignEventHandlerToNavigationManager()
        {
            _navigationManager.PageChanging -= new PageChangingEventHandler(_navigationManager_PageChanging);

            _navigationManager.BTNInnerBackClick -= new EventHandler(_navigationManager_BTNInnerBackClick);
            _navigationManager.BTNInnerCutClick -= new EventHandler(_navigationManager_BTNInnerCutClick);
            _navigationManager.BTNInnerMoveDownClick -= new EventHandler(_navigationManager_BTNInnerMoveDownClick);
            _navigationManager.BTNInnerMoveUpClick -= new EventHandler(_navigationManager_BTNInnerMoveUpClick);
            _navigationManager.BTNInnerNextClick -= new EventHandler(_navigationManager_BTNInnerNextClick);
            _navigationManager.BTNInnerPasteClick -= new EventHandler(_navigationManager_BTNInnerPasteClick);
            _navigationManager.BTNInnerCopyClick -= new EventHandler(_navigationManager_BTNInnerCopyClick);
        }

        /// <summary>
        /// Each inner button handler forwards its action to every BTGUI manager of the current
        /// step, none of the others.
        /// </summary>
        void _navigationManager_BTNInnerCopyClick(object sender, EventArgs e)
        {
            this._componentManager.GetBTGUIsByStep(this._stepManager.CurrentStep.Id).ForEach(
                btGuiManager => { btGuiManager.Copy(); });
        }

        void _navigationManager_BTNInnerPasteClick(object sender, EventArgs e)
        {
            this._componentManager.GetBTGUIsByStep(this._stepManager.CurrentStep.Id).ForEach(
                btGuiManager => { btGuiManager.Paste(); });
        }

        void _navigationManager_BTNInnerNextClick(object sender, EventArgs e)
        {
            this._componentManager.GetBTGUIsByStep(this._stepManager.CurrentStep.Id).ForEach(
                btGuiManager => { btGuiManager.Next(); });
        }

        void _navigationManager_BTNInnerMoveUpClick(object sender, EventArgs e)
        {
            this._componentManager.GetBTGUIsByStep(this._stepManager.CurrentStep.Id).ForEach(
                btGuiManager => { btGuiManager.Up(); });
        }

        void _navigationManager_BTNInnerMoveDownClick(object sender, EventArgs e)
        {
            this._componentManager.GetBTGUIsByStep(this._stepManager.CurrentStep.Id).ForEach(
                btGuiManager => { btGuiManager.Down(); });
        }

        void _navigationManager_BTNInnerCutClick(object sender, EventArgs e)
        {
            this._componentManager.GetBTGUIsByStep(this._stepManager.CurrentStep.Id).ForEach(
                btGuiManager => { btGuiManager.Cut(); });
        }

        /// <summary>
        /// The Back button maps to Prev on the BTGUI managers.
        /// </summary>
        void _navigationManager_BTNInnerBackClick(object sender, EventArgs e)
        {
            this._componentManager.GetBTGUIsByStep(this._stepManager.CurrentStep.Id).ForEach(
                btGuiManager => { btGuiManager.Prev(); });
        }

        /// <summary>
        /// Returning false cancels the page change when saving is refused; otherwise the step
        /// switch happens here before true is returned.
        /// </summary>
        private bool _navigationManager_PageChanging(int pageNumber)
        {
            if (!TrySavingProject())
                return false;

            this.GoToStep(pageNumber);

            return true;
        }

        #endregion

        private void _stepManager_ErrorCollected(object sender, Exception exception)
        {
            CollectExceptions(sender, exception);
        }

        /// <summary>
        /// With a subscriber the exception is passed on unchanged; without one a BTException is
        /// rethrown and any other exception is replaced by a localized BTException that does not
        /// carry the original.
        /// </summary>
        private void CollectExceptions(object sender, Exception exception)
        {
            if (ErrorCollected != null)
            {
                ErrorCollected(sender, exception);
            }
            else
            {
                if (exception is BTException)
                    throw exception;
                else
                {
                    throw new BTException(Localize.GetString("err.UnableInit"));
                }
            }
        }

        #endregion

        #region Dispose

        /// <summary>
        /// Each manager is detached from its handlers, disposed and set to null; the nulls make
        /// StopComponents, StartComponents, StartWait and EndWait no-ops afterwards.
        /// </summary>
        public void Dispose()
        {
            if (this._navigationManager != null)
            {
                UnassignEventHandlerToNavigationManager();
                this._navigationManager.Dispose();
                this._navigationManager = null;
            }

            if (this._controlManager != null)
            {
                this._controlManager.Dispose();
                this._controlManager = null;
            }
            
            if (this._stepManager != null)
            {
                UnassignEventHandlerToStepManager();
                this._stepManager.Dispose();
                this._stepManager = null;
            }

            if (this._componentManager != null)
            {
                UnassignEventHandlerToComponentManager();
                this._componentManager.Dispose();
                this._componentManager = null;
            }
        }

        #endregion

        /// <summary>
        /// Notifies every component in all steps, not just the current one, that the project is
        /// about to be saved.
        /// </summary>
        public void ProjectSaving()
        {
            this._componentManager.GetAllSDCComponents().ForEach(component =>
            {
                component.ProjectSaving();
            });
        }

        #endregion
    }
}

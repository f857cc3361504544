/*
 * Keeps a registry of SDCComponent objects, answers queries that filter it by step id and by
 * component type or interface, and re-raises the components' events through its own events so that
 * one subscriber hears every component. Add appends a component and subscribes to its error and
 * project events, plus the events tied to its concrete type. Dispose undoes those subscriptions,
 * disposes each component and drops the list, so no other member should be called after it. Per
 * step, SetLinkedManagers and DoDataExchange pair the first GalviVexManager with the step's
 * BTTreeManagers. "First" means earliest added, because the LINQ queries keep the list's insertion
 * order.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.SDCCore;
using System.Linq;
using CalraVia.BTTree.Manager;
using CalraVia.Core.SDCCore.Interfaces;
using CalraVia.GalviVex;
using CalraVia.BTGUI;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SDC.Utility;
using System.Xml;
using System.Collections;
using ProjectModifiedEventHandler = CalraVia.Core.SDCCore.Interfaces.ProjectModifiedEventHandler;

namespace CalraVia.SDC.Manager
{
    internal class SDCComponentManager
    {
        #region Events

        /// <summary>
        /// Each of these events is raised only by a private relay handler below, with the arguments
        /// it got from a registered component, so subscribing here covers components added both
        /// before and after the subscription.
        /// </summary>
        internal event DynamicNodeCountChangedEventHandler DynamicNodeCountChanged;
        internal event LinkedPropertyValueChangedEventHandler LinkedPropertyChanged;
        internal event PropertyModifiedEventHandler PropertyModified;
        internal event BTTreeNodeSelected NodeSelected;
        internal event BTTreeLinkedNodeTextChanged LinkedNodeTextChanged;
        internal event GetDataForControlEventHandler UpdateRequested;
        internal event BTGUIButtonsStatusChangedHandler ButtonsStatusChanged;
        internal event ProjectValidationCompletedHandler ProjectValidationCompleted;
        internal event SDCErrorCollectedEventHandler ErrorCollected;
        internal event ProjectModifiedEventHandler ProjectModified;

        #endregion

        #region CTOR DTOR
        internal SDCComponentManager()
        {
            // Starting with an empty list lets the list-returning queries give empty results, and
            // the "first" lookups give null, before any Add.
            _componentList = new List<SDCComponent>();
        }

        internal void Dispose()
        {
            // A second Dispose finds the list already null and does nothing.
            if (_componentList != null)
            {
                _componentList.ForEach(sdcComponent =>
                {
                    // Removing with a fresh delegate instance works because delegates compare
                    // equal when they wrap the same method on the same target, here this manager.
                    sdcComponent.ErrorCollected -= new SDCErrorCollectedEventHandler(sdcComponent_ErrorCollected);
                    if (sdcComponent is IManageProject)
                    {
                        (sdcComponent as IManageProject).ProjectModified -= new ProjectModifiedEventHandler(sdcComponent_ProjectModified);
                    }
                    // Type-specific handlers are detached before the component is disposed, so
                    // events it raises while disposing no longer reach this manager's subscribers.
                    UnassignSpecificEventHandler(sdcComponent);
                    sdcComponent.Dispose();
                    sdcComponent = null;
                });

                _componentList.Clear();
                // From here on Add and the filtering queries fail on the null list, and
                // GetAllSDCComponents returns null.
                _componentList = null;
            }
        }

        #endregion

        #region INTERNAL

        /// <summary>
        /// Nothing checks for duplicates: adding the same component twice stores it twice and
        /// subscribes twice, so each of its forwarded events reaches subscribers twice.
        /// </summary>
        internal void Add(SDCComponent sdcComponent)
        {
            _componentList.Add(sdcComponent);
            sdcComponent.ErrorCollected += new SDCErrorCollectedEventHandler(sdcComponent_ErrorCollected);

            if (sdcComponent is IManageProject)
            {
                (sdcComponent as IManageProject).ProjectModified += new ProjectModifiedEventHandler(sdcComponent_ProjectModified);
            }

            AssignSpecificEventHandler(sdcComponent);
        }

        /// <summary>
        /// Returns the internal list itself, not a copy; components added through it skip the event
        /// subscriptions that Add makes.
        /// </summary>
        internal List<SDCComponent> GetAllSDCComponents()
        {
            return _componentList;
        }

        internal SDCComponent GetComponent(int id)
        {
            // Throws InvalidOperationException when no component has the id; when several share
            // it, the earliest added wins.
            return _componentList.Where(component => component.Id == id).ToList().First();
        }

        internal List<SDCComponent> GetComponents(List<int> ids)
        {
            // Result order follows the registry, not ids, and a repeated id in ids does not repeat
            // a component.
            return _componentList.Where(component => ids.Contains(component.Id)).ToList();
        }

        internal List<SDCComponent> GetAllFilterableSDCComponents()
        {
            // Implementing IFilterable is not enough; the component must also answer true from
            // IsFilterable at call time, so the result can change between calls, and the same
            // holds for IUpdatable below.
            return _componentList.Where(component => component is IFilterable && ((component as IFilterable).IsFilterable())).ToList();
        }

        internal List<SDCComponent> GetAllUpdatableSDCComponents()
        {
            return _componentList.Where(component => component is IUpdatable && ((component as IUpdatable).IsUpdatable())).ToList();
        }

        /// <summary>
        /// Not limited to a step, unlike the linkable, waiting and start/stop queries.
        /// </summary>
        internal List<ILocalizable> GetAllLocalizableSDCComponents()
        {
            return _componentList.Where(component => component is ILocalizable).Select(component => component as ILocalizable).ToList();
        }

        internal List<SDCComponent> GetAllComponentThatManageProject()
        {
            return _componentList.Where(mgr => mgr is IManageProject).ToList();
        }

        internal List<SDCComponent> GetAllComponentThatManageProjectByStep(int stepId)
        {
            return GetAllSDCComponentsByStep(stepId).Where(mgr => mgr is IManageProject).ToList();
        }

        internal List<SDCComponent> GetAllSDCComponentsByStep(int stepId)
        {
            return _componentList.Where(component => component.StepId == stepId).ToList();
        }

        internal List<ILinkable> GetAllLinkableComponentsByStep(int stepId)
        {
            return GetAllSDCComponentsByStep(stepId).Where(component => component is ILinkable).Select(component => component as ILinkable).ToList();
        }

        internal List<IWaiting> GetAllWaitingComponentsByStep(int stepId)
        {
            // Tests step and interface in one pass, giving the same result as
            // GetAllSDCComponentsByStep followed by the interface test.
            return _componentList.Where(component => (component.StepId == stepId && component is IWaiting)).Select(component => component as IWaiting).ToList();
        }

        internal List<IStartStop> GetAllStartStopComponentsByStep(int stepId)
        {
            return _componentList.Where(component => (component.StepId == stepId && component is IStartStop)).Select(component => component as IStartStop).ToList();
        }

        internal List<ILanguageChangeable> GetAllSDCComponentLanguageChangeable()
        {
            return _componentList.Where(component => component is ILanguageChangeable).Select(component => component as ILanguageChangeable).ToList();
        }

        internal List<GalviVexManager> GetParametersManagersByStep(int stepId)
        {
            return GetAllSDCComponentsByStep(stepId).Where(component => component is GalviVexManager).Select(component => component as GalviVexManager).ToList();
        }

        /// <summary>
        /// Returns null when the step has no GalviVexManager; with several, only the earliest added
        /// is returned.
        /// </summary>
        internal GalviVexManager GetFirstParametersManagerOfStep(int stepId)
        {
            List<GalviVexManager> parsMgrList = GetParametersManagersByStep(stepId);

            if (parsMgrList.Count > 0)
            {
                return parsMgrList[0];
            }

            return null;
        }

        /// <summary>
        /// Same rule as GetFirstParametersManagerOfStep: null when the step has no tree, otherwise
        /// the earliest added.
        /// </summary>
        internal BTTreeManager GetFirstBTTreeOfStep(int stepId)
        {
            List<BTTreeManager> btTreeMgrList = GetBTTreesByStep(stepId);

            if (btTreeMgrList.Count > 0)
            {
                return btTreeMgrList[0];
            }

            return null;
        }

        internal List<BTTreeManager> GetBTTreesByStep(int stepId)
        {
            return GetAllSDCComponentsByStep(stepId).Where(component => component is BTTreeManager).Select(component => component as BTTreeManager).ToList();
        }

        internal List<BTGUIManager> GetBTGUIsByStep(int stepId)
        {
            return GetAllSDCComponentsByStep(stepId).Where(component => component is BTGUIManager).Select(component => component as BTGUIManager).ToList();
        }

        internal List<BTTreeManager> GetAllBTTrees()
        {
            return _componentList.Where(component => component is BTTreeManager).Select(component => component as BTTreeManager).ToList();
        }

        internal List<GalviVexManager> GetAllParametersManagers()
        {
            return _componentList.Where(component => component is GalviVexManager).Select(component => component as GalviVexManager).ToList();
        }

        internal List<SDCComponent> GetAllSDCComponentsExceptStep(int stepId)
        {
            // Except works as a set difference and keeps the remaining order: with A in step 1 and
            // B, C in step 2, asking for step 2 yields [A], and a component stored twice appears
            // once.
            return GetAllSDCComponents().Except(GetAllSDCComponentsByStep(stepId)).ToList();
        }

        internal List<BTTreeManager> GetBTTreeManagerExceptStep(int stepId)
        {
            return GetAllBTTrees().Except(GetBTTreesByStep(stepId)).ToList();
        }

        internal List<GalviVexManager> GetParametersManagerExceptStep(int stepId)
        {
            return GetAllParametersManagers().Except(GetParametersManagersByStep(stepId)).ToList();
        }

        internal List<BTTreeManager> GetBTTreesFromSDCComponentList(List<SDCComponent> list)
        {
            return list.Where(component => component is BTTreeManager).Select(component => component as BTTreeManager).ToList();
        }

        internal List<GalviVexManager> GetParametersManagerFromSDCComponentList(List<SDCComponent> list)
        {
            return list.Where(component => component is GalviVexManager).Select(component => component as GalviVexManager).ToList();
        }

        /// <summary>
        /// For each step, the first BTTreeManager and the first GalviVexManager record each other's
        /// Id; e.g. tree 5 and parameters manager 9 in step 3 end with the tree linked to 9 and the
        /// manager linked to 5. A step lacking either kind is skipped, and later managers of those
        /// kinds in the same step stay unlinked.
        /// </summary>
        internal void SetLinkedManagers(List<int> stepIdList)
        {
            foreach (int stepId in stepIdList)
            {
                GalviVexManager parsMgr = GetFirstParametersManagerOfStep(stepId);
                BTTreeManager treeMgr = GetFirstBTTreeOfStep(stepId);

                if (treeMgr != null && parsMgr != null)
                {
                    treeMgr.SetLinkedComponentId(parsMgr.Id);
                    parsMgr.SetLinkedComponentId(treeMgr.Id);
                }
            }
        }

        /// <summary>
        /// Asks the step's project-managing components in insertion order and stops at the first
        /// that claims vItem, giving it back in comp and its answer in obj.
        /// </summary>
        internal bool DoesStepManageValidityItem(int stepId, ValidityItem vItem, out object obj, out SDCComponent comp)
        {
            comp = null;
            // comp stays null on false, but obj is reassigned by each DoesManageValidityItem call
            // through its out argument, so on false it holds what the last component wrote; it is
            // null only when the step has no such component.
            obj = null;

            foreach (SDCComponent manager in GetAllComponentThatManageProjectByStep(stepId))
            {
                if ((manager is IManageProject) && (manager as IManageProject).DoesManageValidityItem(vItem, out obj))
                {
                    comp = manager;
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Walks the registry rather than distinct steps, so a step holding several components is
        /// searched once per component; the answer is unchanged because each search of that step
        /// stops at the same first match.
        /// </summary>
        internal bool GetStepThatManageValdityItem(ValidityItem vItem, out int stepId, out object nodeId, out SDCComponent mgr)
        {
            nodeId = null;
            // stepId stays -1 when no step manages vItem; nodeId and mgr then follow the rules of
            // DoesStepManageValidityItem.
            stepId = -1;
            mgr = null;

            foreach (SDCComponent manager in _componentList)
            {
                if (DoesStepManageValidityItem(manager.StepId, vItem, out nodeId, out mgr))
                {
                    // mgr was found among the components of manager.StepId, so this equals the
                    // step that was searched.
                    stepId = mgr.StepId;
                    return true;
                }
            }
            return false;
        }

        internal bool IsComponentInStep(SDCComponent component, int stepId)
        {
            return component.StepId == stepId;
        }

        /// <summary>
        /// Does nothing unless the step has at least one BTTreeManager and at least one
        /// GalviVexManager.
        /// </summary>
        internal void DoDataExchange(int stepId)
        {
            List<BTTreeManager> lTrees = GetBTTreesByStep(stepId);

            if (lTrees.Count == 0) { return; }

            List<GalviVexManager> lParsMgr = GetParametersManagersByStep(stepId);

            if (lParsMgr.Count == 0) { return; }

            // Only the step's first parameters manager supplies the mapping, and the same
            // Hashtable object is handed to every tree of the step.
            Hashtable htLeafNodeIds = lParsMgr[0].GetLeafNodeIdsMapping();

            lTrees.ForEach(treeMgr =>
            {
                treeMgr.SetLeafNodeIdsMapping(htLeafNodeIds);
            });
        }

        /// <summary>
        /// Returns an empty Hashtable when the step has no project-managing component.
        /// </summary>
        internal Hashtable GetLeafDescriptionsByStep(int stepId)
        {
            Hashtable retHT = new Hashtable();

            GetAllComponentThatManageProjectByStep(stepId).ForEach(mgr =>
            {
                // The merge result replaces retHT each time, so every component's descriptions
                // accumulate in insertion order; how clashing keys resolve is left to
                // SDCUtility.MergeLeafDescriptionHashtable.
                retHT = SDCUtility.MergeLeafDescriptionHashtable(retHT, (mgr as IManageProject).GetLeafDescription());
            });

            return retHT;
        }

        #endregion

        #region PRIVATE
        private List<SDCComponent> _componentList;

        /// <summary>
        /// The else-if chain attaches handlers for the first matching type only, so a component of
        /// several of these types gets one set; UnassignSpecificEventHandler tests the types in the
        /// same order so it detaches exactly what was attached here.
        /// </summary>
        private void AssignSpecificEventHandler(SDCComponent mgr)
        {
            if (mgr is GalviVexManager)
            {
                GalviVexManager mgrP = mgr as GalviVexManager;
                mgrP.LinkedPropertyChanged += new LinkedPropertyValueChangedEventHandler(parMgr_LinkedPropertyChanged);
                mgrP.PropertyModified += new PropertyModifiedEventHandler(parMgr_PropertyModified);
                mgrP.DynamicNodeCountChanged += new DynamicNodeCountChangedEventHandler(parMgr_DynamicNodeCountChanged);
            }
            else
                if (mgr is BTTreeManager)
                {
                    BTTreeManager mgrT = mgr as BTTreeManager;
                    mgrT.NodeSelected += new BTTreeNodeSelected(treeMgr_NodeSelected);
                    mgrT.LinkedNodeTextChanged += new BTTreeLinkedNodeTextChanged(treeMgr_LinkedNodeTextChanged);
                }
                else
                    if (mgr is CurveRenderingManager)
                    {
                        CurveRenderingManager cmgr = mgr as CurveRenderingManager;
                        cmgr.UpdateRequested += new GetDataForControlEventHandler(cmgr_UpdateRequested);
                    }
                    else
                        if (mgr is BTGUIManager)
                        {
                            BTGUIManager btGuiMgr = mgr as BTGUIManager;
                            btGuiMgr.ButtonsStatusChanged += new BTGUIButtonsStatusChangedHandler(btGuiManager_ButtonsStatusChanged);
                            btGuiMgr.ProjectValidationCompleted += new ProjectValidationCompletedHandler(btGuiManager_ProjectValidationCompleted);
                        }
        }

        private void UnassignSpecificEventHandler(SDCComponent mgr)
        {
            // Returns quietly for null; Add has already used the component before reaching
            // AssignSpecificEventHandler, which has no such check.
            if (mgr == null) { return; }

            if (mgr is GalviVexManager)
            {
                GalviVexManager mgrP = mgr as GalviVexManager;
                mgrP.LinkedPropertyChanged -= new LinkedPropertyValueChangedEventHandler(parMgr_LinkedPropertyChanged);
                mgrP.PropertyModified -= new PropertyModifiedEventHandler(parMgr_PropertyModified);
                mgrP.DynamicNodeCountChanged -= new DynamicNodeCountChangedEventHandler(parMgr_DynamicNodeCountChanged);
            }
            else
                if (mgr is BTTreeManager)
                {
                    BTTreeManager mgrT = mgr as BTTreeManager;
                    mgrT.NodeSelected -= new BTTreeNodeSelected(treeMgr_NodeSelected);
                    mgrT.LinkedNodeTextChanged -= new BTTreeLinkedNodeTextChanged(treeMgr_LinkedNodeTextChanged);
                }
                else
                    if (mgr is CurveRenderingManager)
                    {
                        CurveRenderingManager cmgr = mgr as CurveRenderingManager;
                        cmgr.UpdateRequested -= new GetDataForControlEventHandler(cmgr_UpdateRequested);
                    }
                    else
                        if (mgr is BTGUIManager)
                        {
                            BTGUIManager btGuiMgr = mgr as BTGUIManager;
                            btGuiMgr.ButtonsStatusChanged -= new BTGUIButtonsStatusChangedHandler(btGuiManager_ButtonsStatusChanged);
                            btGuiMgr.ProjectValidationCompleted -= new ProjectValidationCompletedHandler(btGuiManager_ProjectValidationCompleted);
                        }
        }

        #region BTGUIManager events handler

        /// <summary>
        /// Passes sender through unchanged so subscribers see the originating component rather than
        /// this manager.
        /// </summary>
        private void btGuiManager_ProjectValidationCompleted(object sender, ProjectValidity value)
        {
            if (ProjectValidationCompleted != null)
            {
                ProjectValidationCompleted(sender, value);
            }
        }

        private void btGuiManager_ButtonsStatusChanged(object sender, bool? backEnabled, bool? aheadEnabled, bool? upEnabled, bool? downEnabled, bool? copyEnabled, bool? cutEnabled, bool? pasteEnabled)
        {
            if (ButtonsStatusChanged != null)
            {
                ButtonsStatusChanged(sender, backEnabled, aheadEnabled, upEnabled, downEnabled, copyEnabled, cutEnabled, pasteEnabled);
            }
        }

        #endregion

        #region CurveRenderingManager EventManager
        /// <summary>
        /// Returns null when nobody subscribes; with several subscribers, the multicast delegate
        /// returns the value of the last one invoked.
        /// </summary>
        private object cmgr_UpdateRequested(object arg)
        {
            if (UpdateRequested != null)
            {
                return UpdateRequested(arg);
            }

            return null;
        }
        #endregion

        #region BTTreeManager events handler
        /// <summary>
        /// Forwards the publishing tree's id as given; this manager adds no routing or filtering by
        /// step.
        /// </summary>
        private void treeMgr_LinkedNodeTextChanged(int id, string categoryId, string value)
        {
            if (LinkedNodeTextChanged != null)
            {
                LinkedNodeTextChanged(id, categoryId, value);
            }
        }

        private void treeMgr_NodeSelected(int idPublisher, System.Windows.Forms.TreeViewEventArgs e)
        {
            if (NodeSelected != null)
            {
                NodeSelected(idPublisher, e);
            }
        }
        #endregion

        #region GalviVexManager events handler
        /// <summary>
        /// Forwarded as received from whichever GalviVexManager raised it; the publisher id is what
        /// lets subscribers tell managers apart.
        /// </summary>
        private void parMgr_DynamicNodeCountChanged(int idPublischer, string nodeId, int count, bool ismodified)
        {
            if (DynamicNodeCountChanged != null)
            {
                DynamicNodeCountChanged(idPublischer, nodeId, count, ismodified);
            }
        }

        private void parMgr_PropertyModified(int idPublisher, string nodeId, string linkedNode, string nodeValue)
        {
            if (PropertyModified != null)
            {
                PropertyModified(idPublisher, nodeId, linkedNode, nodeValue);
            }
        }

        private void parMgr_LinkedPropertyChanged(int id, string linkedNode, string value)
        {
            if (LinkedPropertyChanged != null)
            {
                LinkedPropertyChanged(id, linkedNode, value);
            }
        }
        #endregion

        #region SDCComponent EventHandler
        /// <summary>
        /// Forwarded for any IManageProject component, not one concrete type, since Add subscribes
        /// through the interface.
        /// </summary>
        private void sdcComponent_ProjectModified(object sender, int managerId, XmlDocument projectXml)
        {
            if (ProjectModified != null)
            {
                ProjectModified(sender, managerId, projectXml);
            }
        }

        /// <summary>
        /// Errors from every registered component come through here; when nobody subscribes they
        /// are dropped without notice.
        /// </summary>
        private void sdcComponent_ErrorCollected(object sender, Exception exception)
        {
            if (ErrorCollected != null)
            {
                ErrorCollected(sender, exception);
            }
        }
        #endregion

        #endregion
    }
}

namespace CalraVia.GalviVex.Managers
{
    using CalraVia.GalviVex.Gui;
    using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
    using CalraVia.GalviVex.Model;
    using CalraVia.GalviVex.Events;
    using CalraVia.GalviVex.StaticGrid.Builder;
    using CalraVia.GalviVex.StaticGrid;
	using CalraVia.GalviVex.Utility;
    using CalraVia.Core;
    using CalraVia.Core.SDCCore;
    using System;
    using System.Windows.Forms;
    using VisualHint.SmartPropertyGrid;
    using System.Xml;

    /// <summary>
    /// Class PropertyGridManager.
    /// </summary>
    internal class PropertyGridManager : IGalviVexControl
    {
        #region Events

        /// <summary>
        /// Occurs when [editor scenario requested].
        /// </summary>
        internal event EditorScenarioRequestedEventHandler EditorScenarioRequested;

        /// <summary>
        /// Occurs when [error collected].
        /// </summary>
        internal event SDCErrorCollectedEventHandler ErrorCollected;

        /// <summary>
        /// Occurs when [parameter modified].
        /// </summary>
        internal event ParameterModifiedEventHandler ParameterModified;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the PropertyGridManager class.
        /// </summary>
        /// <param name="modelReference">The model reference.</param>
        /// <param name="imgContainer">The image container.</param>
        /// <param name="showHelp">if set to <c>true</c> the help is shown.</param>
        /// <param name="applyStyle">if set to <c>true</c> the style is applied.</param>
        internal PropertyGridManager(Entities modelReference, PGImagesContainer imgContainer, bool showHelp, bool applyStyle)
        {
            _modelReference = modelReference;
            _imgContainer = imgContainer;

            // The grid is built and populated before any handler is attached, so building raises
            // no PropertyChanged or button callbacks here.
            _pGrid = new PGParametersManager(applyStyle, showHelp);

            PGParamsMgrBuilder.Build(_pGrid, _modelReference);
            // Tags are reset after Build, so this step must follow the build.
            _pGrid.ResetTags();
            _pGrid.SetCommentVisibility(showHelp);
            
            AssignEventHandler();
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Assigns the event handler.
        /// </summary>
        private void AssignEventHandler()
        {
            // Each handler added here must be removed in UnassignEventHandler; removing a new
            // delegate for the same method matches the one added.
            _pGrid.PropertyButtonIsClicked += new PropertyButtonClicked_EventHandler(_grid_PropertyButtonClicked);
            _pGrid.PropertyChanged += new PGParametersManager.PropertyChangedEventHandler(_grid_PropertyChanged);
            _pGrid.DisplayValuesNeeded += new DisplayValuesNeeded_EventHandler(_grid_DisplayValuesNeeded);
        }

        /// <summary>
        /// Unassigns the event handler.
        /// </summary>
        private void UnassignEventHandler()
        {
            _pGrid.PropertyButtonIsClicked -= new PropertyButtonClicked_EventHandler(_grid_PropertyButtonClicked);
            _pGrid.PropertyChanged -= new PGParametersManager.PropertyChangedEventHandler(_grid_PropertyChanged);
            _pGrid.DisplayValuesNeeded -= new DisplayValuesNeeded_EventHandler(_grid_DisplayValuesNeeded);
        }

        /// <summary>
        /// Disposes this instance.
        /// </summary>
        internal void Dispose()
        {
            // Repeated calls do nothing because _pGrid is set to null after the first one; other
            // members assume _pGrid is not null.
            if (_pGrid != null)
            {
                UnassignEventHandler();
                // ReleaseInstance runs before Dispose, while the control still exists.
                _pGrid.ReleaseInstance();
                _pGrid.Dispose();
                _pGrid = null;
            }
        }

        /// <summary>
        /// Handles the DisplayValuesNeeded event of the _grid control.
        /// </summary>
        /// <param name="e">The <see cref="DisplayedValuesNeededEventArgs"/> instance containing the event data.</param>
        void _grid_DisplayValuesNeeded(DisplayedValuesNeededEventArgs e)
        {
            // Values are filled in only when the grid asks for them, from the shared model.
            PGParamsMgrBuilder.PopulateValue(_pGrid, e, _modelReference);
        }

        /// <summary>
        /// Handles the PropertyChanged event of the _grid control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="VisualHint.SmartPropertyGrid.PropertyChangedEventArgs"/> instance containing the event data.</param>
        void _grid_PropertyChanged(object sender, VisualHint.SmartPropertyGrid.PropertyChangedEventArgs e)
        {
            ParameterHasBeenModified(e.PropertyEnum);
        }

        /// <summary>
        /// Handles the PropertyButtonIsClicked event of the _grid control.
        /// </summary>
        /// <param name="e">The <see cref="VisualHint.SmartPropertyGrid.PropertyButtonClickedEventArgs"/> instance containing the event data.</param>
        void _grid_PropertyButtonClicked(PropertyButtonClickedEventArgs e, string parameterId)
        {
            try
            {
                // An unknown parameterId may give null here; any exception is routed to
                // ErrorCollected instead of reaching the grid.
                Parameter p = _modelReference.GetParameter(parameterId);

                if (p.Type == ModelEntityType.Plugin)
                {
                    ShowPluginDialog(e, p);
                }
                else if (p.Type == ModelEntityType.EditorScenari)
                {
                    // Raised without a null check; with no subscriber this throws and goes to
                    // ErrorCollected.
                    EditorScenarioRequested(p);
                }
            }
            catch (Exception ex)
            {
                if (ErrorCollected != null)
                {
                    this.ErrorCollected(this, ex);
                }
            }
        }
        #endregion

        #region Internal Methods

        /// <summary>
        /// Sets the visibility.
        /// </summary>
        /// <param name="visible">if set to <c>true</c> [visible].</param>
        internal void SetVisibility(bool visible)
        {
            _pGrid.Visible = visible;
        }

        /// <summary>
        /// Draws the specified node id.
        /// </summary>
        /// <param name="nodeId">The node id.</param>
        /// <param name="selectedEntity">
        /// Entity select on click
        /// </param>
        internal void Draw(string nodeId, ModelEntity selectedEntity)
        {
            // The image list is set after redrawing because the redraw rebuilds the properties it
            // refers to.
            PGParamsMgrBuilder.DrawGridBasedOnSelectedNodeId(_pGrid, _modelReference, nodeId);
            PGUtil.SetPropertyImgList(_pGrid, _imgContainer, _modelReference);

            // A null selection leaves focus wherever the redraw put it.
            if (selectedEntity != null) { _pGrid.SetFocusOnProperty(selectedEntity.Id); }
        }

        /// <summary>
        /// Sets the focus on a specific property of the property grid.
        /// </summary>
        /// <param name="parameterId">The parameter id.</param>
        internal void SetFocusOnAPropertyOfPropertyGrid(string parameterId)
        {
            _pGrid.SetFocusOnProperty(parameterId);
        }

        internal void SetCategoryText(string catId, string value)
        {
            _pGrid.SetCategoryText(catId, value);
        }

        internal void SetPropertyFontBold(int idProperty, bool bold)
        {
            _pGrid.SetPropertyFontBold(idProperty, bold);
        }

        // 2014/03/10 bug21538
        internal void ExecEventsByOrigin(Parameter parameter, XmlDocument projectXml)
        {
            // Runs only events whose origin is this parameter, capped at Event.MaxCycle passes.
            EventsManager.ExecByOrigin(parameter.Id, Event.MaxCycle, _modelReference, projectXml);
        }

        internal void ExecAllInit(XmlDocument projectXml)
        {
            EventsManager.ExecAllInit(Event.MaxCycle, _modelReference, projectXml);
        }

        /// <summary>
        /// return InvokeRequired value for contract with MDIContainer 
        /// </summary>
        /// <returns></returns>
        public bool GetInvokeRequired()
        {
            return _pGrid.InvokeRequired;
        }

        /// <summary>
        /// return pgrid for contract with MDIContainer 
        /// </summary>
        /// <returns></returns>
        public Control GetControl()
        {
            return _pGrid;
        }

        /// <summary>
        /// Shows the plugin dialog.
        /// </summary>
        /// <param name="e">The <see cref="VisualHint.SmartPropertyGrid.PropertyButtonClickedEventArgs"/> instance containing the event data.</param>
        /// <param name="p">The <see cref="Parameter"/> instance containing the plugin.</param>
        private void ShowPluginDialog(PropertyButtonClickedEventArgs e, Parameter p)
        {
            // Show is expected to block until the plugin closes, because its response is read
            // right after.
            p.Plugin.Show();
            if (p.Plugin.GetResponse() == CalraVia.GUI.Plugins.Common.Response.Apply)
            {
                // Only Apply writes the plugin result into the grid cell and reports a change; any
                // other response leaves the value as it was.
                e.PropertyEnum.Property.Value.SetValue(PluginManager.GetPluginValue(p));

                ParameterHasBeenModified(e.PropertyEnum);
            }
        }

        /// <summary>
        /// Parameters the has been modified.
        /// </summary>
        /// <param name="propEnum">The prop enum.</param>
        private void ParameterHasBeenModified(PropertyEnumerator propEnum)
        {
            // The grid property id is turned into the model parameter id through the grid's own
            // mapping, keyed by the id as a string.
            int idProp = propEnum.Property.Id;
            string idParameter = _pGrid.GetIdParameter("" + idProp);
            
            Parameter parameter = _modelReference.GetParameter(idParameter);


            // 2013/12/23
            // Bug 16979: Lo scorrimento delle righe torna alla prima dopo un cambio di riga
            PGParamsMgrBuilder.SetFirstVisibleRow(_pGrid);

            // Listeners are told about every change, including the plugin path, which sets the
            // value outside the normal edit.
            if (ParameterModified != null)
            {
                ParameterModified(parameter);
            }
        }
        #endregion

        internal void StartWait()
        {
            _pGrid.UseWaitCursor = true;
        }

        internal void EndWait()
        {
            _pGrid.UseWaitCursor = false;
        }

        #region Private Fields

        private PGParametersManager _pGrid;

        private Entities _modelReference;

        private PGImagesContainer _imgContainer;

        #endregion
    }
}

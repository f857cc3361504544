namespace CalraVia.GalviVex.Model
{
    using CalraVia.GalviVex.Localization;
    using CalraVia.GalviVex.Managers;
    using CalraVia.GalviVex.Resources;
    using CalraVia.GalviVex.StaticGrid.Converter;
    using CalraVia.Core.Validation.ProjectsValidity;
    using CalraVia.GUI.Plugins.Common;
    using System;
    using System.Collections.Generic;
    using System.Xml;
    using System.ComponentModel;

    /// <summary>
    /// Abstract class ModelEntityBase.
    /// </summary>
    internal abstract class ModelEntity
    {
        /// <summary>
        /// Initializes a new instance of the ModelEntity class.
        /// </summary>
        internal ModelEntity()
        {
            ReadOnly = false;
            Leaf = string.Empty;
            Mandatory = false;
            Modified = false;
            Enabled = true;
            Visible = true;
            ParameterStatus = CalraVia.GalviVex.Model.EntityStatus.Ok;
            RegExp = string.Empty;
            // A resource key, not text; it is presumably localized where the message is shown.
            RegExpMsg = "regExp.defaultErr";
            RunEvent = false;
        }
        #region Public Properties

        /// <summary>
        /// Gets or sets the id.
        /// </summary>
        /// <value>The id.</value>
        internal string Id { get; set; }

        /// <summary>
        /// Gets or sets the type.
        /// </summary>
        /// <value>The type.</value>
        internal ModelEntityType Type { get; set; }

        /// <summary>
        /// Gets or sets the tag.
        /// </summary>
        /// <value>The tag.</value>
        internal string Tag { get; set; }

        /// <summary>
        /// Gets or sets the tag comm.
        /// </summary>
        /// <value>The tag comm.</value>
        internal string TagComm { get; set; }

        /// <summary>
        /// Gets or sets the localize tag.
        /// </summary>
        /// <value>The localize tag.</value>
        internal bool LocalizeTag { get; set; }

        private string _leaf = ""; 

        /// <summary>
        /// Gets or sets the leaf.
        /// </summary>
        /// <value>The leaf.</value>
        internal string Leaf
        {
            get { return _leaf; }
            set { _leaf = value; }
        }

        /// <summary>
        /// Gets or sets the default value.
        /// </summary>
        /// <value>The default value.</value>
        internal string DefaultValue { get; set; }

        /// <summary>
        /// Gets or sets the order.
        /// </summary>
        /// <value>The order.</value>
        internal int Order { get; set; }
        internal bool ReadOnly { get; set; }
        internal bool RunEvent { get; set; }
        internal bool Mandatory { get; set; }
        internal bool Modified { get; set; }

        private bool _enabled = true; 
        internal bool Enabled
        {
            get { return _enabled; }
            set { _enabled = value; }
        }

        private bool _visible = true;
        internal bool Visible
        {
            get { return _visible; }
            set { _visible = value; }
        }

        private EntityStatus _parameterStatus;

        internal EntityStatus ParameterStatus
        {
            get { return _parameterStatus; }
            set { _parameterStatus = value; }
        }
        internal ValidityItem FormalValidity { get; set; }

        // 2012/10/11
        [DefaultValue(false)]
        internal bool PluginUseSetValues { get; set; }

        /// <summary>
        /// Gets or sets the plugin node.
        /// </summary>
        /// <value>The plugin node.</value>
        internal XmlNode PluginNode { get; set; }

        /// <summary>
        /// Gets or sets the plugin.
        /// </summary>
        /// <value>The plugin.</value>
        internal PluginManagerBase Plugin { get; set; }

        /// <summary>
        /// Gets or sets the type of the plugin.
        /// </summary>
        /// <value>The type of the plugin.</value>
        internal PluginType PluginType { get; set; }

        /// <summary>
        /// Determines whether this instance is plugin.
        /// </summary>
        /// <returns></returns>
        internal bool IsPlugin()
        {
            return Type == ModelEntityType.Plugin;
        }

        /// <summary>
        /// Gets or sets the plugin description.
        /// </summary>
        /// <value>The plugin description.</value>
        internal string PluginDescription
        {
            get
            {
                if (this.Plugin == null)
                {
                    return "";
                }
                return Plugin.GetDescription();
            }
            // The setter discards the value; the description always comes from the plugin, or is
            // empty without one.
            set { }
        }
        internal Range Range { get; set; }

        /// <summary>
        /// Gets or sets the Editor Scenario model.
        /// </summary>
        /// <value>The Editor Scenario.</value>
        internal EditorScenarioInfo EditorScenario { get; set; }
        
        private string _regex = "";

        /// <summary>
        /// Gets or sets the reg exp.
        /// </summary>
        /// <value>The reg exp.</value>
        internal string RegExp
        {
            get { return _regex; }
            set { _regex = value; }
        }

        string _regExpMsg = ""; 

        /// <summary>
        /// Gets or sets the reg exp MSG.
        /// </summary>
        /// <value>The reg exp MSG.</value>
        internal string RegExpMsg
        {
            get { return _regExpMsg; }
            set { _regExpMsg = value; }
        }

        private List<ListItem> _list = new List<ListItem>();

        /// <summary>
        /// Gets or sets the list.
        /// </summary>
        /// <value>The list.</value>
        internal List<ListItem> List
        {
            get { return _list; }
            set { _list = value; }
        }

        /// <summary>
        /// Gets or sets the _id img list.
        /// </summary>
        /// <value>The _id img list.</value>
        private List<string> _idImgList = new List<string>();
        internal List<string> IdImgList
        {
            get { return _idImgList; }
            set { _idImgList = value; }
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Adds the list item.
        /// </summary>
        /// <param name="tag">The tag.</param>
        /// <param name="value">The value.</param>
        /// <param name="localizable">[true] if the property has to be localized</param>
        ///<param name="img">[image id] that references the image to use</param>
        internal void AddListItem(string tag, string value, bool localizable, string img)
        {
            ListItem l = new ListItem(tag, value, localizable, img);
            // This overload localizes the item at once; the overload with explicit text does not.
            l.Localize();
            List.Add(l);
        }

        /// <summary>
        /// Adds the list item.
        /// </summary>
        /// <param name="tag">The tag.</param>
        /// <param name="text">The text.</param>
        /// <param name="value">The value.</param>
        /// <param name="localizable">[true] if the property has to be localized</param>
        ///<param name="img">[image id] that references the image to use</param>
        internal void AddListItem(string tag, string text, string value, bool localizable, string img)
        {
            ListItem l = new ListItem(tag, text, value, localizable, img);
            List.Add(l);
        }

        /// <summary>
        /// set range
        /// </summary>
        /// <param name="min"></param>
        /// <param name="max"></param>
        internal void SetRange(int min, int max)
        {
            Range = new Range(min, max);
        }

        /// <summary>
        /// get description
        /// </summary>
        /// <returns></returns>
        internal string GetDescription()
        {
            if (Tag == null)
            {
                return null;
            }
			// When LocalizeTag is false the tag is returned as the text itself.
			if (!LocalizeTag) { return Tag; }
            return Localize.GetString(Tag);
        }

        /// <summary>
        /// Gets the comment.
        /// </summary>
        /// <returns></returns>
        internal string GetComment()
        {
            if (TagComm == null)
            {
                return null;
            }
            if (LocalizeTag)
            {
                return Localize.GetString(TagComm);
            }
            return TagComm;
        }

        /// <summary>
        /// needed to have grid translate it
        /// </summary>
        /// <returns></returns>
        internal bool HasToBeLocalized()
        {
            return Type == ModelEntityType.String;
        }

        /// <summary>
        /// Reset value to default
        /// </summary>
        internal void ResetToDefault()
        {
            // Goes through the Value setter, so a null DefaultValue throws there, and the usual
            // normalization and RunEvent rules apply.
            Value = DefaultValue;

			// Plugin entities recompute their value from the plugin after the default is applied.
			if (this.Type == ModelEntityType.Plugin)
            {
                PluginManager.SetPluginValue(this);
            }
        }

        internal void SetEditorScenarioValue()
        {
            if (Type != ModelEntityType.EditorScenari)
            {
                return;
            }
            if (EditorScenario == null)
            {
                return;
            }
            // Stores a resource key, not display text; the grid is expected to localize it.
            Value = (EditorScenario.IsConfigured) ? "editorScenari.Configured" : "editorScenari.NotConfigured";            
        } 
        #endregion

        /// <summary>
        /// Gets or sets the value.
        /// </summary>
        /// <value>The value.</value>
        [TypeConverter(typeof(ParamsMgrConverter))]
        public string Value
        {
            get { return _value; }
            set
            {
                // 2014/01/16
                // bug 17636: Il parametro obbligatorio accetta cancellazione di valore ma non salva il file .prg in output
                // per non perdere l'errore di parametro mandatory vuoto
                if (value.Trim().Equals("") && !Mandatory)
                {
                    _value = value;
                    return;
                }

                // RunEvent is set only on a real change and never cleared here; it stays set until
                // other code resets it.
                if (!_value.Equals(value))
                {
                    RunEvent = true;
                }
                string newValue = value;
                int number;
                switch (Type)
                {
                    case ModelEntityType.Int:
                            // Int values are normalized, for example " 007" becomes "7"; text that
                            // does not parse is kept as typed for validation to report.
                            bool isNumber = int.TryParse(value, out number);
                            if (isNumber)
                            {
                                newValue = number.ToString();
                            }
                            else
                            {
                                newValue = value;
                            }
                            break;
                    case ModelEntityType.NumericRange:
                            if (int.TryParse(value, out number))
                            {
                                newValue = number.ToString();
                            }
                            break;
                    case ModelEntityType.EditorScenari:
                        break;
                    case ModelEntityType.TrackBar: 
                        break;
                }
                _value = newValue;
            }//value set
        }
        string _value = "";

        /// <summary>
        /// Increment to Value from Selected List
        /// </summary>
        /// <returns></returns>
        internal bool IncrementValue()
        {
            try
            {
                if (List == null)
                {
                    return false;
                }
                if (List.Count == 0)
                {
                    return false;
                }
                string oldValue = Value;
                string newValue = null;
                int c, i;
                // Cycles to the entry after the current value and wraps from the last back to the
                // first; for items A, B, C a value of C becomes A.
                for (c = List.Count, i = 0; i < c; i++)
                {
                    if (List[i].Value.Equals(oldValue))
                    {
                        if (i != c - 1)
                        {
                            newValue = List[i + 1].Value;
                            break;
                        }
                        else
                        {
                            newValue = List[0].Value;
                            break;
                        }
                    }
                }
                // Returns false when the current value is not in the list, leaving Value
                // unchanged.
                if (newValue == null)
                {
                    return false;
                }

                this.Value = newValue;
                return true;
            }
            catch
            {
                return false;
            }
        }

        internal void ChangeLanguage()
        {
            // Only TagList entities are relocalized; other list items keep the text set when they
            // were created.
            if (Type == ModelEntityType.TagList)
            {
                for (int i = 0; i < List.Count; i++)
                {
                    List[i].Text = Localize.GetString(List[i].Tag);
                }
            }

        }

    }

}//namespace

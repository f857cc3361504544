using System.Collections;
using System.Collections.Generic;
using System.Linq;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// The model of the component: categories, parameters, grid nodes and events of the parameters
    /// file, with the values of the project read into them.
    /// </summary>
    internal class Entities
    {
        private readonly List<Category> _categories = new List<Category>();
        private readonly List<Parameter> _parameters = new List<Parameter>();
        private readonly List<Parameter> _computedParameters = new List<Parameter>();
        private readonly Hashtable _leafParameters = new Hashtable();
        private readonly Dictionary<string, Node> _nodes = new Dictionary<string, Node>();
        private readonly List<Event> _events = new List<Event>();

        internal Entities(List<string> localizationStrings)
        {
            LocalizationStrings = localizationStrings;
            HLeafNodeIds = new Hashtable();
            HLeafParametersDescription = new Hashtable();
        }

        #region Properties

        internal List<string> LocalizationStrings { get; set; }

        /// <summary>
        /// Leaf of the project -> List&lt;string&gt; of the ids of the nodes that show it.
        /// </summary>
        internal Hashtable HLeafNodeIds { get; private set; }

        /// <summary>
        /// Leaf of the project -> List&lt;string&gt; of the descriptions of its parameters.
        /// </summary>
        internal Hashtable HLeafParametersDescription { get; private set; }

        /// <summary>
        /// The events, by priority once OrderEventsByPriority has run.
        /// </summary>
        internal List<Event> Events
        {
            get { return _events; }
        }

        #endregion

        #region Building

        internal void AddCategory(string id, Category category)
        {
            _categories.Add(category);
        }

        internal void AddParameter(string id, Parameter parameter)
        {
            _parameters.Add(parameter);
        }

        internal void AddParameterLinkedToComputedField(Parameter parameter)
        {
            _computedParameters.Add(parameter);
        }

        internal void AddLeafParameter(string leaf, Parameter parameter)
        {
            if (!_leafParameters.ContainsKey(leaf))
                _leafParameters.Add(leaf, new List<Parameter>());
            ((List<Parameter>)_leafParameters[leaf]).Add(parameter);
        }

        internal void AddNode(string id, Node node)
        {
            _nodes[id] = node;
        }

        internal void AddEvent(Event ev)
        {
            _events.Add(ev);
        }

        /// <summary>
        /// Sorts the events by priority; events of the same priority keep the order of the file.
        /// </summary>
        internal void OrderEventsByPriority()
        {
            List<Event> sorted = _events.OrderBy(ev => ev.Priority).ToList();
            _events.Clear();
            _events.AddRange(sorted);
        }

        internal void FillLeafNodeIdHT()
        {
            HLeafNodeIds = new Hashtable();
            _parameters.Where(p => p.Leaf.Trim().Length > 0).ToList().ForEach(p => AddToTable(HLeafNodeIds, p.Leaf, GetNodeIdByParameterId(p.Id)));
            GetAllDynamicNodes().ForEach(node =>
            {
                AddToTable(HLeafNodeIds, node.DataSource, node.NodeId);
                node.EntityModel.ColumnList.ForEach(column => AddToTable(HLeafNodeIds, column.Leaf, node.NodeId));
            });
        }

        internal void FillLeafParametersDescriptionHT()
        {
            HLeafParametersDescription = new Hashtable();
            _parameters.Where(p => p.Leaf.Trim().Length > 0).ToList().ForEach(p => AddToTable(HLeafParametersDescription, p.Leaf, p.GetDescription()));
            GetAllDynamicNodes().ForEach(node => node.EntityModel.ColumnList.ForEach(column => AddToTable(HLeafParametersDescription, column.Leaf, column.GetDescription())));
        }

        #endregion

        #region Queries

        /// <summary>
        /// Null when there is no category of that id.
        /// </summary>
        internal Category GetCategory(string id)
        {
            return _categories.Find(category => category.Id == id);
        }

        internal List<Category> GetAllCategories()
        {
            return _categories;
        }

        /// <summary>
        /// Null when there is no parameter of that id.
        /// </summary>
        internal Parameter GetParameter(string id)
        {
            return _parameters.Find(p => p.Id == id);
        }

        internal List<Parameter> GetAllParameters()
        {
            return _parameters;
        }

        /// <summary>
        /// The parameters of a leaf (the list kept by the model), null when none.
        /// </summary>
        internal List<Parameter> GetLeafParameters(string leaf)
        {
            return leaf == null ? null : _leafParameters[leaf] as List<Parameter>;
        }

        internal List<Parameter> GetComputedParameters()
        {
            return _computedParameters;
        }

        /// <summary>
        /// Null for an unknown id; the nodes shown in the property grid are not registered.
        /// </summary>
        internal Node GetNode(string id)
        {
            Node node;
            return id != null && _nodes.TryGetValue(id, out node) ? node : null;
        }

        internal DynamicNode GetDynamicNode(string id)
        {
            return GetNode(id) as DynamicNode;
        }

        internal List<DynamicNode> GetAllDynamicNodes()
        {
            return _nodes.Values.OfType<DynamicNode>().ToList();
        }

        internal List<Parameter> GetAllLinkedParameters()
        {
            return _parameters.FindAll(p => !string.IsNullOrEmpty(p.LinkedNodeId));
        }

        internal Parameter GetEditorScenarioParameter()
        {
            return _parameters.Find(p => p.Type == ModelEntityType.EditorScenari);
        }

        /// <summary>
        /// The parameters and the grid columns of a type.
        /// </summary>
        internal List<ModelEntity> GetEntities(ModelEntityType type)
        {
            return _parameters.Cast<ModelEntity>()
                .Concat(GetAllDynamicNodes().SelectMany(node => node.EntityModel.ColumnList))
                .Where(ntt => ntt.Type == type).ToList();
        }

        /// <summary>
        /// The row of a grid entity, null when there is none.
        /// </summary>
        internal GridEntity GetRow(string entityTypeId, int rowId)
        {
            return GetAllDynamicNodes().SelectMany(node => node.Rows).FirstOrDefault(row => row.EntityTypeId == entityTypeId && row.Id == rowId);
        }

        /// <summary>
        /// The entities that hold a value of the project: the parameters and the grid cells.
        /// </summary>
        internal List<ModelEntity> GetValueEntities()
        {
            return _parameters.Cast<ModelEntity>()
                .Concat(GetAllDynamicNodes().SelectMany(node => node.Rows).SelectMany(row => row.Entities)).ToList();
        }

        internal string GetNodeIdByParameterId(string id)
        {
            Parameter p = GetParameter(id);
            Category category = p == null ? null : GetCategory(p.IdCat);
            return category == null ? null : category.NodeId;
        }

        internal string GetFirstNodeIdFromLeaf(string leaf)
        {
            List<string> nodeIds = leaf == null ? null : HLeafNodeIds[leaf] as List<string>;
            return nodeIds == null || nodeIds.Count == 0 ? null : nodeIds[0];
        }

        #endregion

        #region Values and statuses

        /// <summary>
        /// Puts back the default values and empties the grid nodes, before another project is read;
        /// a parameter with no leaf is not the project's (e.g. a device's value) and keeps its value.
        /// </summary>
        internal void Clear()
        {
            _parameters.ForEach(p =>
            {
                if (p.DefaultValue != null && p.Leaf.Trim().Length > 0)
                    p.Value = p.DefaultValue;
                p.Modified = false;
                p.FormalValidity = null;
            });
            GetAllDynamicNodes().ForEach(node => node.Clear());
        }

        internal void UpdateEditorScenarioParameterValue()
        {
            Parameter p = GetEditorScenarioParameter();
            if (p != null)
                p.SetEditorScenarioValue();
        }

        /// <summary>
        /// Sets the values given by parameter id; true when one of the parameters of the selected
        /// node changed.
        /// </summary>
        internal bool ParameterValuesUpdate(Hashtable values, string selectedNode)
        {
            bool redraw = false;
            foreach (DictionaryEntry entry in values)
            {
                Parameter p = GetParameter(entry.Key as string);
                string value = entry.Value == null ? null : entry.Value.ToString();
                if (p == null || value == null || value == p.Value)
                    continue;
                p.Value = value;
                redraw |= GetNodeIdByParameterId(p.Id) == selectedNode;
            }
            return redraw;
        }

        /// <summary>
        /// Shows and hides parameters and categories by id; true when one of the selected node
        /// changed.
        /// </summary>
        internal bool UpdateEntityVisibility(List<GUIItemStatus> statuses, string selectedNode)
        {
            bool redraw = false;
            foreach (GUIItemStatus status in statuses)
            {
                Parameter p = GetParameter(status.Id);
                ModelEntity ntt = (ModelEntity)p ?? GetCategory(status.Id);
                if (ntt == null || ntt.Visible == status.Status)
                    continue;
                ntt.Visible = status.Status;
                redraw |= (p != null ? GetNodeIdByParameterId(p.Id) : ((Category)ntt).NodeId) == selectedNode;
            }
            return redraw;
        }

        /// <summary>
        /// Translates the texts of the tag lists again (cells share their column's list).
        /// </summary>
        internal void ChangeLanguage()
        {
            GetEntities(ModelEntityType.TagList).ForEach(ntt => ntt.ChangeLanguage());
        }

        internal void ResetEntitiesStatus()
        {
            GetValueEntities().ForEach(ntt => ntt.ParameterStatus = EntityStatus.Ok);
        }

        /// <summary>
        /// Gives the status of a validation finding to the entities of its leaf (and row); an
        /// entity keeps the worst status it gets.
        /// </summary>
        internal void SetLinkedEntitiesStatus(ValidityItem item)
        {
            EntityStatus status = item.Severity == Severity.Warning ? EntityStatus.Warning : EntityStatus.Error;
            GetValueEntities().Where(ntt =>
            {
                GridCellEntity cell = ntt as GridCellEntity;
                return ntt.Leaf == item.Leaf && (cell == null || item.ItemId == null || item.ItemId == cell.Id);
            }).ToList().ForEach(ntt =>
            {
                if (status > ntt.ParameterStatus)
                    ntt.ParameterStatus = status;
            });
        }

        /// <summary>
        /// The formal errors of the parameters and cells, as the result of the component.
        /// </summary>
        internal ProjectValidity GetAllFormalErrors(int managerId)
        {
            ProjectValidity result = new ProjectValidity { OwnerId = managerId };
            GetValueEntities().Where(ntt => ntt.FormalValidity != null).ToList().ForEach(ntt => result.Add(ntt.FormalValidity));
            return result;
        }

        internal void Dispose()
        {
            _categories.Clear();
            _parameters.Clear();
            _computedParameters.Clear();
            _leafParameters.Clear();
            _nodes.Clear();
            _events.Clear();
        }

        #endregion

        private static void AddToTable(Hashtable table, string key, string value)
        {
            if (!table.ContainsKey(key))
                table.Add(key, new List<string>());
            List<string> values = (List<string>)table[key];
            if (!values.Contains(value))
                values.Add(value);
        }
    }
}

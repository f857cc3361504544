using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Parser;

namespace CalraVia.GalviVex.Events
{
    /// <summary>
    /// Runs the events of the parameters file. An event whose origin changed tests the origin's
    /// value against its condition and acts on its target; a target whose value changed (and whose
    /// event is recursive) runs its own events in the next pass, for at most maxCycle passes.
    /// </summary>
    internal class EventsManager
    {
        /// <summary>
        /// The runtime events of a parameter that the user changed.
        /// </summary>
        internal static void ExecByOrigin(string parameterId, int maxCycle, Entities model, XmlDocument prj)
        {
            Run(new List<string> { parameterId }, null, EventStart.Runtime, maxCycle, model, prj);
        }

        /// <summary>
        /// The runtime events of a cell of a grid row that the user changed or added; targets are
        /// cells of the same row (by column key) or parameters.
        /// </summary>
        internal static void ExecByOrigin(string entityTypeId, string columnKey, int entityId, Entities model, XmlDocument prj)
        {
            GridEntity row = model.GetRow(entityTypeId, entityId);
            if (row != null)
                Run(new List<string> { columnKey }, row, EventStart.Runtime, Event.MaxCycle, model, prj);
        }

        /// <summary>
        /// The events that run when a project is loaded (start mode OnInit).
        /// </summary>
        internal static void ExecAllInit(int maxCycle, Entities model, XmlDocument prj)
        {
            List<string> origins = model.Events.Where(ev => (ev.OnlyOnInit & EventStart.OnInit) != 0).Select(ev => ev.Origin).Distinct().ToList();
            Run(origins, null, EventStart.OnInit, maxCycle, model, prj);
        }

        private static void Run(List<string> origins, GridEntity row, EventStart start, int maxCycle, Entities model, XmlDocument prj)
        {
            for (int cycle = 0; cycle < maxCycle && origins.Count > 0; cycle++)
            {
                List<string> changed = new List<string>();
                foreach (Event ev in model.Events)
                {
                    if ((ev.OnlyOnInit & start) == 0 || !origins.Contains(ev.Origin))
                        continue;
                    if (row != null && ev.EntityID != null && ev.EntityID != row.EntityTypeId)
                        continue;
                    ModelEntity origin = Find(ev.Origin, row, model);
                    if (origin != null && Exec(ev, origin, row, model, prj) && ev.Recursive && !changed.Contains(ev.Target))
                        changed.Add(ev.Target);
                }
                origins = changed;
            }
        }

        /// <summary>
        /// A column of the row by key, else a parameter by id.
        /// </summary>
        private static ModelEntity Find(string id, GridEntity row, Entities model)
        {
            ModelEntity cell = row == null ? null : row.Entities.Find(c => c.Model.Key == id);
            return cell ?? model.GetParameter(id);
        }

        /// <summary>
        /// Applies the event; true when the value of its target changed. A changed parameter is
        /// checked again and written to the project (the grid writes its rows itself).
        /// </summary>
        private static bool Exec(Event ev, ModelEntity origin, GridEntity row, Entities model, XmlDocument prj)
        {
            bool condition = IsConditionMet(ev.CondOperator, origin.Value ?? string.Empty, ev.ConditionValue ?? string.Empty);
            if (ev.Type == EventTypes.run_enable_dynamic_node || ev.Type == EventTypes.run_disable_dynamic_node)
            {
                DynamicNode node = model.GetDynamicNode(ev.Target);
                if (node != null)
                    node.Enabled = (ev.Type == EventTypes.run_enable_dynamic_node) == condition;
                return false;
            }

            ModelEntity target = Find(ev.Target, row, model);
            if (target == null)
                return false;
            string before = target.Value;
            switch (ev.Type)
            {
                case EventTypes.enable_property:
                    target.Enabled = condition;
                    break;
                case EventTypes.disable_property:
                    target.Enabled = !condition;
                    break;
                case EventTypes.show_property:
                    target.Visible = condition;
                    break;
                case EventTypes.hide_property:
                    target.Visible = !condition;
                    break;
                case EventTypes.set_property_value:
                    if (condition)
                        target.Value = ev.TargetLocalize ? Localize.GetString(ev.TargetValue) : ev.TargetValue;
                    break;
                case EventTypes.reset_to_default:
                    if (condition && target.DefaultValue != null)
                        target.ResetToDefault();
                    break;
                case EventTypes.change_regexp:
                    if (condition)
                        target.RegExp = ev.TargetValue ?? string.Empty;
                    break;
            }
            if (target.Value == before)
                return false;

            ValidityItem item;
            ValidatorManager.DoFormalCheck(target, target.Value, model.LocalizationStrings, out item);
            target.FormalValidity = item;
            if (prj != null && row == null)
                XMLConfParser.SetLeaf(prj, target.Leaf, target.Value);
            return true;
        }

        /// <summary>
        /// Numbers compare as numbers, other text ordinally; "in" takes a ';'-separated list.
        /// </summary>
        private static bool IsConditionMet(ConditionOperator op, string value, string condition)
        {
            switch (op)
            {
                case ConditionOperator.Equal:
                    return value == condition;
                case ConditionOperator.NotEqual:
                    return value != condition;
                case ConditionOperator.GreaterThan:
                    return Compare(value, condition) > 0;
                case ConditionOperator.LessThan:
                    return Compare(value, condition) < 0;
                case ConditionOperator.GreaterEqualThan:
                    return Compare(value, condition) >= 0;
                case ConditionOperator.LessEqualThan:
                    return Compare(value, condition) <= 0;
                case ConditionOperator.In:
                    return condition.Split(';').Contains(value);
                case ConditionOperator.ContainsStr:
                    return value.Contains(condition);
                case ConditionOperator.StartWith:
                    return value.StartsWith(condition);
                case ConditionOperator.EndWith:
                    return value.EndsWith(condition);
                default:
                    return false;
            }
        }

        private static int Compare(string value, string condition)
        {
            decimal x, y;
            if (decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out x) &&
                decimal.TryParse(condition, NumberStyles.Number, CultureInfo.InvariantCulture, out y))
                return x.CompareTo(y);
            return string.CompareOrdinal(value, condition);
        }
    }
}

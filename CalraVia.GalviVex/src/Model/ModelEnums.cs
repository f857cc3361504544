using System;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Data type of a parameter or a grid column (attribute type of the parameters file).
    /// </summary>
    internal enum ModelEntityType
    {
        Undefined,
        String,
        Int,
        List,
        NumericList,
        TagList,
        NumericRange,
        TrackBar,
        Plugin,
        EditorScenari
    }

    /// <summary>
    /// Status of an entity after the checks; a worse status is greater.
    /// </summary>
    internal enum EntityStatus
    {
        Ok,
        Warning,
        Error
    }

    /// <summary>
    /// The value editor of a plugin parameter, named by the child element of the parameter.
    /// </summary>
    internal enum PluginType
    {
        Undefined,
        IPAddress,
        VCTAddress,
        AutomationAddress,
        CondTime,
        MultimediaSources,
        ScheduleScenario,
        IPMediaPlayer,
        CondDevice,
        ImprovedScenario,
        MultimediaAddress,
        WeekDays,
        IPAddressRange,
        GeographicCoordinates,
        OpenCommandBlock,
        VDESystem,
        HomepageDesign,
        AlphaNum,
        Contactos
    }

    /// <summary>
    /// How a computed parameter joins its operands.
    /// </summary>
    internal enum ComputedOperatorType
    {
        unknown,
        concat,
        sum,
        diff
    }

    /// <summary>
    /// How the width of a grid column is given: fitted to the content, in percent, in pixels.
    /// </summary>
    internal enum ColumnWidthType
    {
        Auto,
        Percentuage,
        Fixed
    }

    /// <summary>
    /// How a node is shown: in the property grid or in the tabbed grid.
    /// </summary>
    internal enum NodeViewMode
    {
        PropertyGrid,
        Grid
    }

    /// <summary>
    /// What an event does to its target.
    /// </summary>
    internal enum EventTypes
    {
        undefined,
        enable_property,
        disable_property,
        hide_property,
        show_property,
        set_property_value,
        reset_to_default,
        run_disable_dynamic_node,
        run_enable_dynamic_node,
        change_regexp
    }

    /// <summary>
    /// When an event runs: when a project is loaded, when its origin is edited, or both.
    /// </summary>
    [Flags]
    internal enum EventStart
    {
        OnInit = 1,
        Runtime = 2
    }

    /// <summary>
    /// How the value of the origin is compared with the condition value of an event.
    /// </summary>
    internal enum ConditionOperator
    {
        Undefined,
        Equal,
        NotEqual,
        GreaterThan,
        LessThan,
        GreaterEqualThan,
        LessEqualThan,
        In,
        ContainsStr,
        StartWith,
        EndWith
    }
}

using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    /// <summary>
    /// The user changed the value of a parameter in the property grid.
    /// </summary>
    internal delegate void ParameterModifiedEventHandler(Parameter parameter);

    /// <summary>
    /// The user asked for the scenario editor of the parameter.
    /// </summary>
    internal delegate void EditorScenarioRequestedEventHandler(Parameter parameter);

    /// <summary>
    /// The rows of the grid node changed and are to be written to the project.
    /// </summary>
    internal delegate void SaveDynamicNode(DynamicNode node);

    /// <summary>
    /// The number of rows of a grid node changed.
    /// </summary>
    internal delegate void DynamicNodeCountChangedEventHandlerInternal(string nodeId, int count, bool isModified);

    /// <summary>
    /// The grid asks for the project to be validated.
    /// </summary>
    internal delegate void ValidationRequired_Internal();

    /// <summary>
    /// The user added a row.
    /// </summary>
    internal delegate void PropertyAddedCallback(GridEntity row);

    /// <summary>
    /// The user changed a cell.
    /// </summary>
    internal delegate void PropertyModifiedCallback(GridCellEntity cell);

    /// <summary>
    /// The grid asks for the formal check of a value of an entity; true when it passes.
    /// </summary>
    internal delegate bool FormalCheckRequiredEventHandler(ModelEntity ntt, object value, out ValidityItem item, bool setEntityStatus);
}

using System.Collections.Generic;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// A category of the property grid: a heading over its child categories and parameters.
    /// </summary>
    internal class Category : ModelEntity
    {
        internal Category()
            : base()
        {
            Categories = new List<Category>();
            Parameters = new List<Parameter>();
        }

        /// <summary>
        /// Id of the node the category is shown in.
        /// </summary>
        internal string NodeId { get; set; }

        internal string IdFather { get; set; }

        internal bool IsRoot { get; set; }

        internal bool IsLinked { get; set; }

        internal List<Category> Categories { get; private set; }

        internal List<Parameter> Parameters { get; private set; }

        internal void AddChildCategory(Category category)
        {
            Categories.Add(category);
        }

        internal void AddChildParameter(Parameter parameter)
        {
            Parameters.Add(parameter);
        }
    }
}

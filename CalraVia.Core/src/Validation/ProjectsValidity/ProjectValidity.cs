using System.Collections.Generic;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// The findings of one owner (a module or a component, by its id).
    /// </summary>
    public class ProjectValidity
    {
        private readonly List<ValidityItem> _items = new List<ValidityItem>();

        public int OwnerId { get; set; }

        public List<ValidityItem> Items
        {
            get { return _items; }
        }

        public void Add(ValidityItem item)
        {
            _items.Add(item);
        }

        /// <summary>
        /// Appends the findings of another result.
        /// </summary>
        public void Merge(ProjectValidity other)
        {
            _items.AddRange(other._items);
        }

        public List<ValidityItem> GetWarnings()
        {
            return GetItems(Severity.Warning);
        }

        public List<ValidityItem> GetErrors()
        {
            return GetItems(Severity.Error);
        }

        public List<ValidityItem> GetBlocking()
        {
            return GetItems(Severity.Blocking);
        }

        internal List<ValidityItem> GetItems(Severity severity)
        {
            return _items.FindAll(item => item.Severity == severity);
        }
    }
}

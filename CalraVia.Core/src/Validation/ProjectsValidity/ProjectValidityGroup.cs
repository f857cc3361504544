using System.Collections.Generic;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// The latest result of each owner.
    /// </summary>
    public class ProjectValidityGroup
    {
        private readonly List<ProjectValidity> _list = new List<ProjectValidity>();
        private readonly object _lock = new object();

        /// <summary>
        /// Keeps the result, replacing the previous one of the same owner.
        /// </summary>
        public void SetProjectValidity(ProjectValidity prjValidity)
        {
            lock (_lock)
            {
                _list.RemoveAll(pv => pv.OwnerId == prjValidity.OwnerId);
                _list.Add(prjValidity);
            }
        }

        public List<ProjectValidity> GetProjectValidityList()
        {
            lock (_lock)
            {
                return new List<ProjectValidity>(_list);
            }
        }

        /// <summary>
        /// False while any owner holds an error or a blocking item.
        /// </summary>
        public bool IsProjectValid()
        {
            foreach (ProjectValidity pv in GetProjectValidityList())
            {
                if (pv.GetErrors().Count > 0 || pv.GetBlocking().Count > 0)
                    return false;
            }

            return true;
        }
    }
}

using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// Queries over validation results.
    /// </summary>
    public static class ProjectValidityUtility
    {
        /// <summary>
        /// Owner id of the rules validator's own result; any other owner's result holds custom
        /// errors of a module.
        /// </summary>
        public const int SVM_OWNER_ID = -100;

        public static bool IsProjectValidityRelatedToCustomErrors(ProjectValidity prjValidity)
        {
            return prjValidity.OwnerId != SVM_OWNER_ID;
        }

        public static List<ProjectValidity> GetProjectsValidityFromIds(ProjectValidityGroup group, int[] ids)
        {
            return group.GetProjectValidityList().Where(pv => ids.Contains(pv.OwnerId)).ToList();
        }

        public static List<ValidityItem> GetValidityItems(List<ProjectValidity> prjValidities)
        {
            return prjValidities.SelectMany(pv => pv.Items).ToList();
        }

        public static List<ValidityItem> GetValidityItemBySeverity(List<ProjectValidity> prjValidities, Severity severity)
        {
            return prjValidities.SelectMany(pv => pv.GetItems(severity)).ToList();
        }
    }
}

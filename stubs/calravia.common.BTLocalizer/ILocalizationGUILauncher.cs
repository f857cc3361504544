// Stand-in for the interface of the localization portal client (calravia.common.BTLocalizer), which cannot
// be had: the outcome of the launcher's last call.
using BTLocalizerGUI.LocalizerWCF;

namespace calravia.common.BTLocalizer
{
    public interface ILocalizationGUILauncher
    {
        /// <summary>
        /// How the last call went: Success, or the message and stack trace of its failure.
        /// </summary>
        OperationResult GetResult();
    }
}

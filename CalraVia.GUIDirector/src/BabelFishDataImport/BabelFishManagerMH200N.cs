using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.GUIDirector.Localization;

namespace CalraVia.GUIDirector.BabelFishDataImport
{
    /// <summary>
    /// <c>BabelFishManager</c> of the MH200N style: imports from the loaded interchange MHZ the
    /// project name and the system address of the gateway (KO 61).
    /// </summary>
    internal class BabelFishManagerMH200N : BabelFishManager
    {
        #region Fields

        /// <summary>
        /// KO (configuration number) of the gateway in the MHZ project.
        /// </summary>
        private const int GatewayKO = 61;

        #endregion

        internal BabelFishManagerMH200N(
            string logFolder,
            int logLevel,
            string babelfishTempPath,
            string language,
            XmlDocument prj,
            string projectNameTag
            )
            : base(logFolder, logLevel, babelfishTempPath, language, prj, projectNameTag)
        {
        }

        /// <summary>
        /// Writes the MHZ project name into the project copy at <c>_projectNameTag</c> and keeps the
        /// gateway's system address in <c>SysAddress61</c> (null when the MHZ has no gateway).
        /// </summary>
        internal override void ManageDataImport()
        {
            try
            {
                _projectXml.SelectSingleNode(_projectNameTag).InnerText = _babelFishReader.GetProjectName();
                SysAddress61 = _babelFishReader.GetSysAddress(GatewayKO);
            }
            catch (Exception e)
            {
                // No MHZ loaded, already disposed, or a project without the project-name node: callers
                // only ever see BTException, as with the base class.
                throw e is BTException ? e : new BTException(Localize.GetString("err.BabelFishGenericError"));
            }
        }
    }
}

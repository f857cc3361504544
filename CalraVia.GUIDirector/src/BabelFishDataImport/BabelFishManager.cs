using System;
using System.Text;
using System.Windows.Forms;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector.Localization;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Core.Exceptions;
using System.Xml;
using CalraVia.Core;
using calravia.common.babelfishreader.core;
using System.Xml.XPath;
using System.Runtime.InteropServices;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Core.FileManagement;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;

namespace CalraVia.GUIDirector.BabelFishDataImport
{
    /// <summary>
    /// This class manages a <c>calravia.common.babelfishreader.core.babelfishreader</c>. In particular,
    /// it imports interchange parameters into a copy of the device project.
    /// <seealso>BabelFishStyle</seealso>
    /// </summary>
    abstract class BabelFishManager
    {
        #region Fields

        /// <summary>
        /// <c>babelfishreader</c> to be managed: take note that it should be created with a
        /// a valid style.
        /// </summary>
        protected calravia.common.babelfishreader.core.babelfishreader _babelFishReader;

        /// <summary>
        /// Project XML to ba manipulated.
        /// </summary>
        protected XmlDocument _projectXml;

        /// <summary>
        /// Xpath location of project name in the XML file
        /// </summary>
        protected string _projectNameTag;

        internal string SysAddress61; 

        #endregion

        /// <summary>
        /// To be overridden in derived classes.
        /// </summary>
        internal abstract void ManageDataImport();

        /// <summary>
        /// Constructor: to create a new <c>BabelFishManager</c> specifying various parameters.
        /// </summary>
        internal BabelFishManager(
            string logFolder,
            int logLevel,
            string babelfishTempPath,
            string language,
            XmlDocument prj,
            string projectNameTag
            )
        {
            try
            {
                // The project is copied through InnerXml, so the import works on a separate
                // document and the caller's prj is left untouched.
                _projectNameTag = projectNameTag;
                _babelFishReader = new babelfishreader(logFolder, logLevel, babelfishTempPath, language);
                _projectXml = new XmlDocument();
                _projectXml.InnerXml = prj.InnerXml;
                SysAddress61 = null;
            }
            catch (Exception e)
            {
                // BTException is rethrown as it is; any other failure, including a null prj,
                // becomes a BTException with a localized generic message.
                if (e is BTException)
                    throw e;
                else
                    throw new CalraVia.Core.Exceptions.BTException(Localize.GetString("err.BabelFishGenericError"));
            }
        }

        internal void SetMhzFile(string mhzFile)
        {
            try
            {
                // Returns without action once Dispose has cleared the reader.
                if (_babelFishReader == null) return;

                _babelFishReader.LoadInterchangeMHZ(mhzFile);
            }
            catch (Exception e)
            {
                // Errors are handled the same way as in the constructor, so callers only ever see
                // BTException.
                if (e is BTException)
                    throw e;
                else
                    throw new CalraVia.Core.Exceptions.BTException(Localize.GetString("err.BabelFishGenericError"));
            }
        }

        /// <summary>
        /// This method retrieves the project <c>XmlDocument</c> previously generated.
        /// </summary>
        /// <returns>The XmlDocument being manipulated.</returns>
        internal XmlDocument GetProject()
        {
            // Returns null after Dispose.
            return _projectXml;
        }

        /// <summary>
        /// Destructor for this class.
        /// </summary>
        internal virtual void Dispose()
        {
            // Can be called more than once: the reader is closed only while it is still set, and
            // it is then cleared.
            if (_babelFishReader != null)
            {
                _babelFishReader.CloseInterchangeXML();
                _babelFishReader = null;
            }

            if (_projectXml != null)
            {
                _projectXml = null;
            }

            // Forces a full collection so memory held by the released reader and document is freed
            // right away.
            GC.Collect();
        }
    }

    internal class BabelFishManagerBMNE500 : BabelFishManager
    {
        internal BabelFishManagerBMNE500(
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
        /// Leaves the copied project exactly as the constructor made it, so GetProject returns the
        /// original content.
        /// </summary>
        internal override void ManageDataImport()
        {
        }

        internal override void Dispose()
        {
            base.Dispose();
        }
    }

    internal class BabelFishManagerFactory
    {
        /// <summary>
        /// This method generates a <c>BabelFishManager</c> with the corrisponding instance of a <c>babelfishreader</c> 
        /// based on the specified style.
        /// </summary>
        /// <param name="doc">The device <c>XmlDocument</c></param>
        /// <param name="style">The needed <c>BabelFishStyle</c>.</param>
        /// <returns>Generates the corrisponding <c>BabelFishManager</c></returns>
        /// <remarks>
        /// It is designed as a Factory Method: requesting any BabelFish object.
        /// MH200N returns BabelFishManagerMH200N
        /// BMNE_500 returns BabelFishManagerBMNE500
        /// </remarks>
        /// <example>
        /// Call: BabelFishManagerFactory.GetBabelFishManager(xmlData, BabelFishStyle.MH200N)
        /// </example>
        internal static BabelFishManager GetBabelFishManager(XmlDocument doc, BabelFishStyle style)
        {
            // Both styles use the same temp and template folders and the current language; only
            // the manager type differs.
            switch (style)
            {
                case BabelFishStyle.MH200N:
                    return new BabelFishManagerMH200N(
                        AppFolderManager.GetFolder(FolderTypes.TempBabelFish),
                        LogManager.GetLogLevel(),
                        AppFolderManager.GetFolder(FolderTypes.BabelFishTemplates),
                        AppAttributes.Language, doc, AppAttributes.ProjectNamePath);
                case BabelFishStyle.BMNE500:
                    return new BabelFishManagerBMNE500(
                        AppFolderManager.GetFolder(FolderTypes.TempBabelFish),
                        LogManager.GetLogLevel(),
                        AppFolderManager.GetFolder(FolderTypes.BabelFishTemplates),
                        AppAttributes.Language, doc, AppAttributes.ProjectNamePath);
                // Any other style, such as Unknown, returns null, so callers must check the
                // result.
                default: return null;
            }
        }
    }
}

/*
 * Gives each application folder one bit of an int-based flags enum, which AppFolderManager uses
 * both as the key of its folder table and as the exclude mask of InitAppFolders. The named bits
 * come first; the second block only adds alias names for values already defined.
 */
using System;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Folder types handled by the application
    /// </summary>
    [Flags]
    public enum FolderTypes
    {
        /// <summary>
        /// Each value is a single bit so that types can be combined into the exclude mask of
        /// InitAppFolders. New values need an unused power of two. The names the director uses for
        /// a folder listed here take its value.
        /// </summary>
        TemporaryFolder = 1,
        ServicePackFolder = 2,
        SystemFolder = 4,
        LogFolder = 8,
        IniFolder = 16,
        ExchangeFolder = 32,
        ExtraTmpFolder = 64,
        DefaultProjectFolder = 128,
        CfgRestore = 256,
        BTGUIFolder = 512,
        BabelFishFolder = 1024,
        GuiTemplateWorkingFolder = 2048,
        GuiTemplateWorkingFolderLocalizer = 4096,
        Localizer = 16384,
        SkinsRepository = 32768,
        SkinContentFolder = 65536,
        /// <summary>
        /// ModbasXmlFilePath gets no entry in AppFolderManager.Init, so GetFolder throws for it and
        /// InitAppFolders never creates it.
        /// </summary>
        ModbasXmlFilePath = 131072,
        ProtocolTmp = 262144,
        ProtocolTmpFrw = 524288,
        LpzContent = 1048576,
        BabelFishFolderTmp = 2097152,
        StaticResources = 4194304,
        PluginsDataRepository = 8388608,
        /// <summary>
        /// ProjectTmpFolder takes 8192, the bit left between 4096 and 16384, so the listing order
        /// does not follow the bit order.
        /// </summary>
        ProjectTmpFolder = 8192,
        InstallationFolder = 16777216,
        ExportFolder = 33554432,
        UploadFolder = 67108864,
        ExtraTxFolder = 134217728,
        ApplicationDataEvs = 268435456,
        CommonDataEvs = 536870912,
        /// <summary>
        /// SharedDoc uses bit 30; the next power of two, 2147483648, does not fit an int.
        /// </summary>
        SharedDoc = 1073741824,

        /// <summary>
        /// An alias resolves to the same folder as its target, e.g. GetFolder(FolderTypes.Tmp)
        /// returns the prjTmp path of ProjectTmpFolder. When several names share a value, ToString
        /// may return any of them.
        /// </summary>
        Temporary = TemporaryFolder,
        Tmp = ProjectTmpFolder,
        Conf = DefaultProjectFolder,
        TMP_PROJECT = DefaultProjectFolder,
        DesignerFiles = ExchangeFolder,
        CurrentProject = GuiTemplateWorkingFolder,
        StaticData = StaticResources,
        Mhz = BabelFishFolder,
        Export = ExportFolder,
        Upload = UploadFolder,
        RepoPath = UploadFolder,
        Themes = StaticResources,
        Installation = InstallationFolder,
        Files = IniFolder,
        APP_LOG_FOLDER = LogFolder,
        LOG = LogFolder,
        Log = LogFolder,
        APP_PORTALINTERFACE_FOLDER = Localizer,
        APP_CONF_FILES_FOLDER = GuiTemplateWorkingFolderLocalizer,
        APP_EXTRACT_FILES_FOLDER = ExtraTmpFolder,
        APP_PORTALDOWNLOADED_FOLDER = LpzContent,
        UPGRADE = LpzContent,
        AppFolder = CfgRestore,
        PluginUserToolFolder = CfgRestore,
        CommonExtraFolder = PluginsDataRepository,
        PluginUsrTool = PluginsDataRepository,
        BinaryResources = StaticResources,
        ResFolder = StaticResources,
        DOWNLOAD = SkinsRepository,
        /// <summary>
        /// This alias maps to TemporaryFolder, the tmp subfolder, not to the
        /// AppFolderManager.AppDataFolder root of the same name.
        /// </summary>
        AppDataFolder = TemporaryFolder,
        DataFolder = TemporaryFolder,
        CONF = TemporaryFolder,
        project = TemporaryFolder,
        BtesuFolder = ProtocolTmp,
        ConversionFolder = ProtocolTmp,
        TMP_CONF = ProtocolTmp,
        WorkingCfg = ProtocolTmp,
        TMP = ProtocolTmpFrw,
        TempFolder = ExchangeFolder,
        PluginUserToolDefFld = ExchangeFolder,
        ExtraFolder = ExtraTxFolder,
        TempTxFolder = ExtraTxFolder,
        TempBabelFish = BabelFishFolderTmp,
        BabelFishTemplates = BabelFishFolder
    }
}

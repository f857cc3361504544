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
        /// InitAppFolders. New values need an unused power of two.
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
        CurrentProject = 8192,
        Localizer = 16384,
        SkinsRepository = 32768,
        SkinContentFolder = 65536,
        ModbasXmlFilePath = 131072,
        ProtocolTmp = 262144,
        ProtocolTmpFrw = 524288,
        LpzContent = 1048576,
        BabelFishFolderTmp = 2097152,
        StaticResources = 4194304,
        StaticData = StaticResources,
        PluginsDataRepository = 8388608,
        ApplicationDataEvs = 16777216,
        CommonDataEvs = 33554432,
        SharedDoc = 67108864
    }
}

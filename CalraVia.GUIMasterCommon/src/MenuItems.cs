using System;
namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Menu items definition
    /// </summary>
    [Flags]
    public enum MenuItems
    {
        None = 0,

        /// <summary>
        /// project menu pannel
        /// </summary>
        ProjectOperations = 1,

        /// <summary>
        /// device menu pannel
        /// </summary>
        DeviceOperations = 2,

        /// <summary>
        /// Print to file menu pannel
        /// </summary>
        PrintToFileOperation = 4,

        /// <summary>
        /// Babel fish import menu pannel
        /// </summary>
        BabelFishImportOperation = 8,

        /// <summary>
        /// Modbus menu pannel
        /// </summary>
        ModBusOperations = 16,

        /// <summary>
        /// Languages menu pannel
        /// </summary>
        Languages = 32,

        /// <summary>
        /// Info menu pannel
        /// </summary>
        Info = 64,

        /// <summary>
        /// Csv Export menu pannel
        /// </summary>
        CsvExport = 128,

        /// <summary>
        /// MatricialDigital menu pannel
        /// </summary>
        MatricialDigitalOperations = 256,

        File = ProjectOperations,
        Parameters = DeviceOperations,
        Language = Languages,
        Help = Info,
        Modbus = ModBusOperations,
        Matricial = MatricialDigitalOperations
    }
}

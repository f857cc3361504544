/*
 * Defines the constants the harness code shares: command names in request (ASK_) and response
 * (RESP_) forms, link kinds, file kinds, actions, and the program's two roles.
 */
namespace Nit.Pelsario.Harness
{
    /// <summary>
    /// Values are implicit, from ASK_TryConnection as 0 to RESP_TryConnection as 11, so inserting
    /// or reordering members shifts every later integer.
    /// </summary>
    public enum CommandName
    {
        ASK_TryConnection,
        ASK_ObjModel,
        ASK_FwVersion,
        ASK_HwVersion,
        ASK_Buffer,
        ASK_LingGroup,
        RESP_ObjModel,
        RESP_FwVersion,
        RESP_HwVersion,
        RESP_Buffer,
        RESP_LingGroup,
        RESP_TryConnection,
    }

    public enum ComunicationType
    {
        Com,
        Usb,
        Eth,
    }

    public enum FileType
    {
        /// <summary>
        /// Explicit numbers pin each value; None is 0, so a default FileType reads as None.
        /// </summary>
        None = 0,
        ImageType = 1,
        AudioType = 2,
        FontType = 3,
    }

    public enum StartingAction
    {
        /// <summary>
        /// None is 0, the default of an unset StartingAction.
        /// </summary>
        None,
        Execute,
        ExecuteTryConnection,
        ExecuteAck,
        ExecuteAckContinue,
        ExecuteNack,
        Ask,
        AskCreate,
        Response,
        ResponseCreate,
        OpenConnection,
        CloseConnection,
        CreateGeneralMessage,
        Unknown,
        UnknownCommand,
        IconSelection,
        AudioSelection,
        FontSelection,
        StartSection,
        StartNFZSending,
        EndNFZSending,
        ResponseLBinfo,
        ResponseLBmtu,
        AskLB,
        ResponseBF,
        ResponseNHP,
        ResponseCd,
        ResponseItgd,
        ResponseAgd,
        ResponseFgd,
        ResponseFw,
        ExecuteTestVideo,
        ExecuteMuteVolume,
        ExecuteInit,
    }

    public enum WorkingAs
    {
        Harness,
        Simulator,
    }   
}

Module ModGlobals
    ' Device this build programs: name of its settings section, and its code
    Public Const glcDeviceName As String = "PIC18F452"
    Public Const glcDeviceCode As String = "33"

    ' Settings file, next to this library
    Public ReadOnly glSettingsFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "PIProviderLowLevel.ini")

    ' Working folder of the temporary dumps and of the log
    Public ReadOnly glPathCOMMON_APPDATA As String = IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "PIProviderLowLevel")).FullName
    Public glPathCOMMON_APPDATA_progmem As String = IO.Path.Combine(glPathCOMMON_APPDATA, "progmem.frw")
    Public glPathCOMMON_APPDATA_eedata As String = IO.Path.Combine(glPathCOMMON_APPDATA, "eedata.frw")
    Public glPathCOMMON_APPDATA_userid As String = IO.Path.Combine(glPathCOMMON_APPDATA, "userid.frw")
    Public glPathCOMMON_APPDATA_config As String = IO.Path.Combine(glPathCOMMON_APPDATA, "config.frw")

    ' Baud rate of the PI protocol port (comNumBaudRate)
    Public glComSettings As Integer = Val(GetIniSetting("GENERALE", "BAUD"))

    ' Set by the caller to cancel an erase or a write
    Public glAbort As Boolean

    ' Progress of the running operation, sent with NotifyModComm
    Public glProgressValue As Integer
    Public glProgressMaximum As Integer

    '-----------------------------------------------
    Public Function GetIniSetting(ByVal Section As String, ByVal Key As String) As String
        ' Returns "" when the section or the key is missing.
        Dim lData As IniParser.Model.IniData
        lData = New IniParser.FileIniDataParser().ReadFile(glSettingsFile)
        GetIniSetting = lData(Section)(Key)
        If GetIniSetting Is Nothing Then GetIniSetting = ""
    End Function
    '-----------------------------------------------
    Public Sub Ins2Log(ByVal Text As String, ByVal Important As Boolean)
        ' Milestones and errors are always written; the traces of each frame only with a debug
        ' level above 0. Nothing is written before PresetPic names the log file.
        On Error Resume Next
        If PicBootS.ErrorLogFile = "" Then Exit Sub
        If Important Or PicBootS.DebugLevel > 0 Then
            IO.File.AppendAllText(IO.Path.Combine(glPathCOMMON_APPDATA, PicBootS.ErrorLogFile), Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Text & vbCrLf)
        End If
    End Sub
End Module

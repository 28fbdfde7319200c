' Small working replacement for the maker's shared library (Zenvitor), which can't be had.
Namespace CommUtilities
    Public Class Config
        Public Shared ParentAppLang As String = "en"
        Public Shared ParentAppVersion As String = ""
        Public Shared ParentWindowHandle As Integer
        Public Shared ParentProcessID As Integer
        Public Shared ParentTCPPort As Integer
        Public Shared ParentProcessFileName As String = ""
        Public Shared AppType As String = ""
        Public Shared ReadOnly WebsocketPorts As Integer() = {30801, 30802, 30803}

        ' All files live in one data folder, ApplicationData/ValneNex.
        Private Shared ReadOnly DataFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ValneNex")
        Public Shared ReadOnly ConfigFile As String = DataPath("Config.ini")
        Public Shared ReadOnly XPhoneConfigFile As String = DataPath("XPhone.ini")
        Public Shared ReadOnly CoreLogFile As String = DataPath("Core.log")
        Public Shared ReadOnly CommUtilitiesLogFile As String = DataPath("CommUtilities.log")

        Friend Shared Function DataPath(name As String) As String
            IO.Directory.CreateDirectory(DataFolder)
            Return IO.Path.Combine(DataFolder, name)
        End Function

        Friend Shared ReadOnly Property ServerUrl As String
            Get
                Return Utils.INI.GetINI("Main", "ServerUrl", "https://www.vendor.example", ConfigFile).TrimEnd("/"c)
            End Get
        End Property
    End Class

    ' Timestamped lines to a log file: Log is the core's, Comm the library's own.
    Public Class Logger
        Public Shared ReadOnly Log As New Logger(Config.CoreLogFile)
        Friend Shared ReadOnly Comm As New Logger(Config.CommUtilitiesLogFile)
        Private Shared ReadOnly s_lock As New Object
        Private ReadOnly m_file As String

        Private Sub New(file As String)
            m_file = file
        End Sub

        Public Sub i(message As String)
            Write("I", message)
        End Sub

        Public Sub w(message As String)
            Write("W", message)
        End Sub

        Public Sub e(ex As Object)
            Write("E", ex.ToString())
        End Sub

        Private Sub Write(level As String, message As String)
            SyncLock s_lock
                IO.File.AppendAllText(m_file, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}{3}", Now, level, message, Environment.NewLine))
            End SyncLock
        End Sub
    End Class
End Namespace

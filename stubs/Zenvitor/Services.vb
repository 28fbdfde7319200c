' Small working replacement for the maker's shared library (Zenvitor), which can't be had.
' The report and feedback servers are files in the data folder; updates and plugins come from Config's ServerUrl.
Namespace CommUtilities
    Public Class Report
        Private Shared ReadOnly s_queue As New List(Of String)

        Public Shared Sub SubmitUserBehaviorData(file As String, deleteAfterSubmit As Boolean)
            SyncLock s_queue
                s_queue.Add(IO.File.ReadAllText(file))
            End SyncLock
            If deleteAfterSubmit Then IO.File.Delete(file)
        End Sub

        ' Appends what is queued to Report.txt.
        Public Shared Sub SaveReport()
            SyncLock s_queue
                IO.File.AppendAllLines(Config.DataPath("Report.txt"), s_queue)
                s_queue.Clear()
            End SyncLock
        End Sub
    End Class

    Public Class EasyHttp
        Public Event OnProgressChanged(sender As Object, e As ProgressChangedEventArgs)

        Public Class ProgressChangedEventArgs
            Inherits EventArgs
            Public TotalBytes, ProcessedBytes As Long
            Public AverageSpeed, InstantaneousSpeed As Double
            Public ProgressPercentage As Integer
            Public DownloadUrl, ResponseUrl As String
        End Class

        Public Class CompletedEventArgs
            Inherits EventArgs
            Public FileName As String
        End Class

        ' Downloads url into file, raising OnProgressChanged for each block; speeds in bytes a second.
        Public Sub Download(url As String, file As String)
            Using response = Net.WebRequest.Create(url).GetResponse(), input = response.GetResponseStream(), output = IO.File.Create(file)
                Dim buffer(65535) As Byte, done = 0L, clock = Stopwatch.StartNew(), last = 0.0
                Do
                    Dim count = input.Read(buffer, 0, buffer.Length)
                    If count <= 0 Then Exit Do
                    output.Write(buffer, 0, count)
                    done += count
                    Dim seconds = Math.Max(clock.Elapsed.TotalSeconds, 0.001)
                    RaiseEvent OnProgressChanged(Me, New ProgressChangedEventArgs With {
                        .TotalBytes = response.ContentLength, .ProcessedBytes = done, .AverageSpeed = done / seconds,
                        .InstantaneousSpeed = count / Math.Max(seconds - last, 0.001), .DownloadUrl = url, .ResponseUrl = response.ResponseUri.ToString(),
                        .ProgressPercentage = If(response.ContentLength > 0, CInt(done * 100 \ response.ContentLength), 0)})
                    last = seconds
                Loop
            End Using
        End Sub
    End Class

    ' A product's plugin: installed when its exe exists, else its zip is downloaded and unpacked into the exe's folder.
    Public Class AppPlugin
        Public Event OnRequesting(sender As Object, e As EventArgs)
        Public Event OnDownloadProgressChanged(sender As Object, e As EasyHttp.ProgressChangedEventArgs)
        Public Event OnDownloadCompleted(sender As Object, e As EasyHttp.CompletedEventArgs)
        Public Event OnInstalling(sender As Object, e As EventArgs)
        Public Event OnInstallCompleted(sender As Object, e As EventArgs)
        Public Event OnError(sender As Object, e As Exception)
        Private ReadOnly m_id As CommProduct.enumProductID
        Private ReadOnly m_exe_file As String

        Public Sub New(id As CommProduct.enumProductID, type As String, exeFile As String, language As String, version As String)
            m_id = id
            m_exe_file = exeFile
        End Sub

        Public ReadOnly Property InstallDir As String
            Get
                Return IO.Path.GetDirectoryName(m_exe_file)
            End Get
        End Property

        Public ReadOnly Property NeedUpdate As Boolean
            Get
                Return Not IO.File.Exists(m_exe_file)
            End Get
        End Property

        ' In the background: download, unpack, then OnInstallCompleted; any failure raises OnError.
        Public Sub Update()
            Threading.Tasks.Task.Run(
                Sub()
                    Try
                        RaiseEvent OnRequesting(Me, EventArgs.Empty)
                        Dim http As New EasyHttp
                        AddHandler http.OnProgressChanged, Sub(sender, e) RaiseEvent OnDownloadProgressChanged(Me, e)
                        Dim zip = IO.Path.GetTempFileName()
                        http.Download(CommInfo.AppInfo.GetCommUrlInfo(m_id)("DownloadUrl"), zip)
                        RaiseEvent OnDownloadCompleted(Me, New EasyHttp.CompletedEventArgs With {.FileName = zip})
                        RaiseEvent OnInstalling(Me, EventArgs.Empty)
                        IO.Compression.ZipFile.ExtractToDirectory(zip, InstallDir)
                        IO.File.Delete(zip)
                        RaiseEvent OnInstallCompleted(Me, EventArgs.Empty)
                    Catch ex As Exception
                        Logger.Comm.e(ex)
                        RaiseEvent OnError(Me, ex)
                    End Try
                End Sub)
        End Sub
    End Class
End Namespace

Namespace CommUtilities.Native
    ' The feedback server's stand-in: a submission is one zip in the data folder.
    Public Class Feedback
        Private Shared ReadOnly s_files As New List(Of String)

        Public Shared Sub AddLogFile(file As String)
            s_files.Add(file)
        End Sub

        ' Packs the files that exist, then forgets the list.
        Public Shared Sub SubmitFeedback()
            Dim zip = Config.DataPath(String.Format("Feedback-{0:yyyyMMdd-HHmmss-fff}.zip", Now))
            Using archive = IO.Compression.ZipFile.Open(zip, IO.Compression.ZipArchiveMode.Create)
                For Each file In s_files.Where(AddressOf IO.File.Exists)
                    IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, file, IO.Path.GetFileName(file))
                Next
            End Using
            s_files.Clear()
            Logger.Comm.i("Feedback submitted: " & zip)
        End Sub
    End Class

    ' Fetches the newest version (plain text) from this program's update URL and logs how it compares to the parent's.
    Public Class Updater
        Public Shared Sub Check()
            CheckVersion("Check")
        End Sub

        Public Shared Sub CheckSilent()
            CheckVersion("CheckSilent")
        End Sub

        Private Shared Sub CheckVersion(name As String)
            Threading.Tasks.Task.Run(
                Sub()
                    Try
                        Using client As New Net.WebClient
                            Dim newest = client.DownloadString(CStr(CommInfo.AppInfo.GetCommUrlInfo(CommProduct.enumProductID.ValneNex)("UpdateUrl"))).Trim()
                            If New Version(newest) > New Version(Config.ParentAppVersion) Then
                                Logger.Comm.i(String.Format("{0}: version {1} is newer than {2}", name, newest, Config.ParentAppVersion))
                            Else
                                Logger.Comm.i(String.Format("{0}: version {1} is up to date", name, Config.ParentAppVersion))
                            End If
                        End Using
                    Catch ex As Exception
                        Logger.Comm.w(String.Format("{0} failed: {1}", name, ex.Message))
                    End Try
                End Sub)
        End Sub
    End Class
End Namespace

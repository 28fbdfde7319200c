' Starts the built core as a child of the test process, with a data folder of its own, and talks to it.
Public Class Core
    Implements IDisposable
    Public ReadOnly Home As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Public ReadOnly Process As Process
    Public ReadOnly Socket As WebSocketSharp.WebSocket
    Private ReadOnly m_messages As New Concurrent.BlockingCollection(Of JObject)

    ' parent (this process by default) is named parentName; settings go before Config.ini's ServerUrl of a closed port.
    Public Sub New(Optional caller As String = "", Optional parent As Process = Nothing, Optional parentName As String = Nothing,
                   Optional settings As String = "", Optional hashSuffix As String = "", Optional connect As Boolean = True)
        parent = If(parent, Process.GetCurrentProcess())
        IO.Directory.CreateDirectory(Data(""))
        IO.File.WriteAllText(Data("Config.ini"), "[Main]" & vbLf & settings & vbLf & "ServerUrl=http://127.0.0.1:9")
        Process = ParentApp.StartCore(ParentApp.SignedArgument(New With {.lang = "en", .version = "1.0.0", .ptr = 0, .pid = parent.Id, .port = 0,
                                                               .name = If(parentName, ParentApp.MainModuleName(parent)), .caller = caller}) & hashSuffix, Home)
        If connect Then
            Socket = ParentApp.Connect(Sub(message) m_messages.Add(JObject.Parse(message)))
            WaitFor(Function() Log.Contains("CheckSilent")) ' the window is shown
        End If
    End Sub

    Public Function Data(name As String) As String
        Return IO.Path.Combine(Home, "ValneNex", name)
    End Function

    Public ReadOnly Property Log As String
        Get
            Return Read(Data("Core.log")) & Read(Data("CommUtilities.log"))
        End Get
    End Property

    Public Sub Send(key As String, value As Object)
        Socket.Send(JsonConvert.SerializeObject(New With {.K = key, .V = value}))
    End Sub

    ' The next message with that key.
    Public Function Receive(key As String) As JObject
        Dim message As JObject = Nothing
        Do
            Assert.True(m_messages.TryTake(message, 15000), "no " & key)
        Loop Until CStr(message("K")) = key
        Return message
    End Function

    Public Function Exited() As Boolean
        Return Process.WaitForExit(10000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Socket IsNot Nothing Then Socket.Close()
        If Not Exited() Then Process.Kill()
        IO.Directory.Delete(Home, True)
    End Sub

    ' A file's text while another process may write it; empty when it is missing.
    Public Shared Function Read(file As String) As String
        If Not IO.File.Exists(file) Then Return ""
        Using reader As New IO.StreamReader(New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim clock = Stopwatch.StartNew()
        While Not condition() AndAlso clock.ElapsedMilliseconds < 20000
            Threading.Thread.Sleep(100)
        End While
        Assert.True(condition())
    End Sub

    ' A process to name as the parent or launcher, once it runs sleep.
    Public Shared Function Throwaway() As Process
        Dim sleeper = Process.Start("sleep", "60")
        WaitFor(Function() ParentApp.MainModuleName(Process.GetProcessById(sleeper.Id)) = "sleep")
        Return sleeper
    End Function

    Public Shared Function OnlineCaller(launcher As Process, name As String, channel As String) As String
        Return "arg=" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(New With {.pid = launcher.Id, .name = name, .channel = channel})))
    End Function

    ' Serves body() on a free port of 127.0.0.1 (404 for Nothing); returns the ServerUrl setting for it.
    Public Shared Function Serve(body As Func(Of Byte())) As String
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim url = "http://127.0.0.1:" & CType(free.LocalEndpoint, Net.IPEndPoint).Port & "/"
        free.Stop()
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add(url)
        listener.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Do
                                         Dim response = listener.GetContext().Response, bytes = body()
                                         response.StatusCode = If(bytes Is Nothing, 404, 200)
                                         If bytes IsNot Nothing Then response.Close(bytes, False) Else response.Close()
                                     Loop
                                 End Sub)
        Return "ServerUrl=" & url
    End Function
End Class

' Run as the plugin of the LaunchPlugin tests: it stays up until it is ended.
Module PluginStandIn
    Sub Main()
        Threading.Thread.Sleep(60000)
    End Sub
End Module

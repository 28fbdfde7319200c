' Stand-in for the parent desktop app, which can't be had. It starts the core beside it with a signed argument
' that names this process as the parent, prints each message the core sends and sends each line typed on its
' input; at the end of input it disconnects, and the core ends. Arguments: [language] [caller].
Public Module ParentApp
    Public Const ArgHashSalt As String = "<ARG_HASH_SALT>"

    Sub Main(args As String())
        Dim self = Process.GetCurrentProcess()
        Dim core = StartCore(SignedArgument(New With {.lang = If(args.Length > 0, args(0), "en"), .version = "1.0.0", .ptr = 0, .pid = self.Id,
                                            .port = 0, .name = MainModuleName(self), .caller = If(args.Length > 1, args(1), "")}), Nothing)
        Dim socket = Connect(AddressOf Console.WriteLine)
        If socket Is Nothing Then
            Console.WriteLine("The core did not answer.")
            Return
        End If
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            socket.Send(line)
            line = Console.ReadLine()
        End While
        socket.Close()
        core.WaitForExit(5000)
    End Sub

    ' "arg=<Base64 of the JSON of info>&hash=<MD5 of that and the salt>"
    Public Function SignedArgument(info As Object) As String
        Dim arg = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(info)))
        Return "arg=" & arg & "&hash=" & Utils.MD5(arg & ArgHashSalt, 32)
    End Function

    Public Function MainModuleName(running As Process) As String
        Return IO.Path.GetFileName(running.MainModule.FileName)
    End Function

    ' Starts ValneNex.exe from this program's folder; configHome, when given, is its XDG_CONFIG_HOME.
    Public Function StartCore(argument As String, configHome As String) As Process
        Dim info As New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ValneNex.exe"), """" & argument & """") With {.UseShellExecute = False}
        If configHome IsNot Nothing Then info.EnvironmentVariables("XDG_CONFIG_HOME") = configHome
        Return Process.Start(info)
    End Function

    ' The first of the core's ports that answers within 20 seconds, or Nothing; onMessage gets each message.
    Public Function Connect(onMessage As Action(Of String)) As WebSocket
        For attempt = 1 To 100
            For Each port In Config.WebsocketPorts
                Dim socket As New WebSocket("ws://127.0.0.1:" & port & "/")
                socket.Log.Output = Sub(data, file)
                                    End Sub
                AddHandler socket.OnMessage, Sub(sender, e) onMessage(e.Data)
                socket.Connect()
                If socket.ReadyState = WebSocketState.Open Then Return socket
            Next
            Threading.Thread.Sleep(200)
        Next
        Return Nothing
    End Function
End Module

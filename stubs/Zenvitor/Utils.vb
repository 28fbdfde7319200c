' Small working replacement for the maker's shared library (Zenvitor), which can't be had.
Namespace CommUtilities
    Public Class Utils
        Private Shared ReadOnly s_timers As New List(Of Threading.Timer)

        ' "a=1&b=2" to a dictionary; each pair is split at its first "=", so Base64 values keep theirs.
        Public Shared Function ParseQueryStringToDictionary(query As String) As Dictionary(Of Object, Object)
            Dim map As New Dictionary(Of Object, Object)
            For Each pair In query.Split("&"c)
                Dim at = pair.IndexOf("="c)
                If at > 0 Then map(pair.Substring(0, at)) = pair.Substring(at + 1)
            Next
            Return map
        End Function

        Public Shared Function GetValueFromDictionary(map As Dictionary(Of Object, Object), key As Object, defaultValue As Object) As Object
            Dim value As Object = Nothing
            Return If(map.TryGetValue(key, value), value, defaultValue)
        End Function

        ' Lower-case hex MD5 of the UTF-8 bytes, its first length characters.
        Public Shared Function MD5(value As String, length As Integer) As String
            Using hasher = Security.Cryptography.MD5.Create()
                Return String.Concat(hasher.ComputeHash(Text.Encoding.UTF8.GetBytes(value)).Select(Function(b) b.ToString("x2"))).Substring(0, length)
            End Using
        End Function

        Public Class Base64
            Public Shared Function Decode(value As String) As String
                Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(value))
            End Function
        End Class

        Public Shared Function ParseJson(value As String) As JObject
            Return JObject.Parse(value)
        End Function

        Public Shared Function GetJsonValueFromKey(json As JObject, key As String, Optional defaultValue As Object = Nothing) As Object
            Return GetJsonValueFromKey(json, {key}, defaultValue)
        End Function

        ' The value at a key path as a plain value (an array as a list); defaultValue where there is none.
        Public Shared Function GetJsonValueFromKey(json As JObject, keys As String(), Optional defaultValue As Object = Nothing) As Object
            Dim token As JToken = json
            For Each key In keys
                token = If(TypeOf token Is JObject, token(key), Nothing)
                If token Is Nothing OrElse token.Type = JTokenType.Null Then Return defaultValue
            Next
            Return Plain(token)
        End Function

        Private Shared Function Plain(token As JToken) As Object
            If TypeOf token Is JArray Then Return token.Select(AddressOf Plain).ToList()
            If TypeOf token Is JValue Then Return CType(token, JValue).Value
            Return token
        End Function

        ' The running process with that id, or Nothing.
        Public Shared Function GetProcessByID(pid As Integer) As Process
            Try
                Dim found = Process.GetProcessById(pid)
                If Not found.HasExited Then Return found
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Shared Sub KillProcess(pid As Integer)
            Dim found = GetProcessByID(pid)
            If found IsNot Nothing Then found.Kill()
        End Sub

        ' The first match, or an empty string.
        Public Shared Function RegexGet(input As String, pattern As String) As String
            Return Text.RegularExpressions.Regex.Match(input, pattern).Value
        End Function

        ' Calls callback with the total elapsed ms every interval ms (once when not repeats) until it returns True.
        Public Shared Sub ScheduledTimerWithInterval(interval As Integer, repeats As Boolean, callback As Func(Of Long, Boolean))
            Dim clock = Stopwatch.StartNew()
            Dim timer As Threading.Timer = Nothing
            timer = New Threading.Timer(Sub()
                                            Dim done = True
                                            Try
                                                done = callback(clock.ElapsedMilliseconds) OrElse Not repeats
                                            Catch ex As Exception
                                                Logger.Comm.e(ex)
                                            End Try
                                            If Not done Then timer.Change(interval, Threading.Timeout.Infinite)
                                        End Sub)
            SyncLock s_timers
                s_timers.Add(timer)
            End SyncLock
            timer.Change(interval, Threading.Timeout.Infinite)
        End Sub

        ' The culture name (en-US) of Config.ParentAppLang.
        Public Shared Function GetHttpAcceptLanguage() As String
            Return Globalization.CultureInfo.CreateSpecificCulture(Lang.Code()).Name
        End Function

        ' INI files read and written in managed code.
        Public Class INI
            Public Shared Function GetINI(section As String, key As String, defaultValue As String, file As String) As String
                Dim lines = If(IO.File.Exists(file), IO.File.ReadAllLines(file), New String() {})
                Dim at = Find(lines, section, key)
                Return If(at < 0, defaultValue, lines(at).Substring(lines(at).IndexOf("="c) + 1).Trim())
            End Function

            Public Shared Sub WriteINI(section As String, key As String, value As String, file As String)
                Dim lines = If(IO.File.Exists(file), IO.File.ReadAllLines(file), New String() {}).ToList()
                Dim at = Find(lines, section, key)
                If at >= 0 Then
                    lines(at) = key & "=" & value
                Else
                    Dim head = lines.FindIndex(Function(l) l.Trim().Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase))
                    If head < 0 Then lines.Add("[" & section & "]") : head = lines.Count - 1
                    lines.Insert(head + 1, key & "=" & value)
                End If
                IO.File.WriteAllLines(file, lines)
            End Sub

            ' The index of the line that holds key in section, or -1.
            Private Shared Function Find(lines As IList(Of String), section As String, key As String) As Integer
                Dim inside = False
                For at = 0 To lines.Count - 1
                    Dim line = lines(at).Trim()
                    If line.StartsWith("[") Then
                        inside = line.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase)
                    ElseIf inside AndAlso line.Contains("=") AndAlso line.Substring(0, line.IndexOf("="c)).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then
                        Return at
                    End If
                Next
                Return -1
            End Function
        End Class
    End Class

    ' Strings of the current language from Lang/<code>.ini beside the library, falling back to English, then to the key.
    Public Class Lang
        Public Shared Function GetComm(key As String) As String
            Dim folder = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Lang).Assembly.Location), "Lang")
            Dim english = Utils.INI.GetINI("Lang", key, key, IO.Path.Combine(folder, "en.ini"))
            Return Utils.INI.GetINI("Lang", key, english, IO.Path.Combine(folder, Code() & ".ini"))
        End Function

        ' The two-letter code of Config.ParentAppLang, which may be a code (en) or a name (English).
        Friend Shared Function Code() As String
            Dim found = Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.NeutralCultures).FirstOrDefault(
                Function(c) c.Name.Equals(Config.ParentAppLang, StringComparison.OrdinalIgnoreCase) OrElse c.EnglishName.Equals(Config.ParentAppLang, StringComparison.OrdinalIgnoreCase))
            Return If(found Is Nothing, "en", found.Name)
        End Function
    End Class
End Namespace

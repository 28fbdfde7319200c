' Each job of the core, through the built core started as the parent app starts it.
Public Class CoreTests
    ''' <summary>
    ''' Passed as the launcher with its own main module name, so an online caller argument names a
    ''' process that is really running under that name.
    ''' </summary>
    Private Shared ReadOnly Self As Process = Process.GetCurrentProcess()

    <Fact>
    Public Sub GoodArgumentServesHandshake()
        ' The default constructor connects and waits until the log shows CheckSilent, so the
        ' handshake is already queued when Receive looks for it.
        Using core As New Core()
            ' Receive drops messages with other keys and waits up to 15 seconds for each one.
            Dim info = core.Receive("Handshake")("V")
            Assert.Equal(core.Process.Id, CInt(info("PID")))
            ' The argument asked for port 0, so the port reported must be one the core picked from
            ' its own list.
            Assert.Contains(CInt(info("Port")), Config.WebsocketPorts)
            Assert.Equal("ValneNex Core Service", CStr(info("AppInfo")("LocalizedName")))
            Assert.Equal("https://www.vendor.example/en/itunes", CStr(info("UrlInfo")("iTunesPageUrl")))
            Assert.NotNull(info("UrlInfo")("iTunesDownloadUrl"))
            Assert.False(CBool(info("PassportInfo")("IsActive")))
            Assert.Contains("AppType: ", core.Log)
        End Using
    End Sub

    <Fact>
    Public Sub BadHashOrParentEndsCoreAtOnce()
        ' The appended "0" makes the signed argument fail its hash check. The core ends before any
        ' socket exists, so connect is off.
        Using core As New Core(hashSuffix:="0", connect:=False)
            Assert.True(core.Exited())
            Assert.Contains("Invalid args hash", core.Log)
        End Using
        ' A sleep process as the parent, named "other" below, so the name given does not match its
        ' main module name "sleep".
        Dim parent = Core.Throwaway()
        Using core As New Core(parent:=parent, parentName:="other", connect:=False)
            Assert.True(core.Exited())
            ' The core ends the mismatched parent as well as itself.
            Assert.True(parent.WaitForExit(5000))
        End Using
    End Sub

    <Fact>
    Public Sub OnlineLauncherSetsAppTypeOrEndsCore()
        ' Launched online by this process under its real module name on the Vol-Ging channel,
        ' which sets the app type and turns on the cart button.
        Using core As New Core(caller:=Core.OnlineCaller(Self, ParentApp.MainModuleName(Self), "Vol-Ging"))
            Assert.True(CBool(core.Receive("Handshake")("V")("AppInfo")("DisplayCartButton")))
            Assert.Contains("AppType: Vol-Ging", core.Log)
            Assert.DoesNotContain("trial reminder", core.Log)
        End Using
        Dim parent = Core.Throwaway()
        ' The launcher name "other" does not match this process, so the core ends itself and the
        ' throwaway parent.
        Using core As New Core(caller:=Core.OnlineCaller(Self, "other", "Vol-Ging"), parent:=parent, connect:=False)
            Assert.True(core.Exited())
            Assert.True(parent.WaitForExit(5000))
            Assert.Contains("Invalid online args, exit", core.Log)
        End Using
    End Sub

    <Fact>
    Public Sub ParentGoneEndsCore()
        Dim parent = Core.Throwaway()
        Using core As New Core(parent:=parent)
            ' Waiting for the parent's exit first means the core's own exit within 10 seconds is
            ' timed from the parent's death.
            parent.Kill()
            parent.WaitForExit()
            Assert.True(core.Exited())
            Assert.Contains("Invalid process, exit core service", core.Log)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownKeyIsAnswered()
        Using core As New Core()
            ' Any key the core does not know is answered under "Response" plus the key, here
            ' ResponseFoo.
            core.Send("Foo", New With {.A = 1})
            Assert.Equal("Unknown command", CStr(core.Receive("ResponseFoo")("V")("Error")))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeLaunageAnswersInNewLanguage()
        Using core As New Core()
            ' The default "en" argument gives en-US in this file.
            Dim ini = core.Data("XPhone.ini")
            Assert.Equal("en-US", Utils.INI.GetINI("XPhone", "HttpAcceptLanguage", "", ini))
            core.Send("ChangeLaunage", New With {.Lang = "German"})
            Dim info = core.Receive("ResponseChangeLaunage")("V")
            Assert.Equal("ValneNex Kerndienst", CStr(info("AppInfo")("LocalizedName")))
            Assert.Equal("https://www.vendor.example/de/itunes", CStr(info("UrlInfo")("iTunesPageUrl")))
            ' WaitFor is needed because the file can be written after the reply has already
            ' arrived.
            Core.WaitFor(Function() Utils.INI.GetINI("XPhone", "HttpAcceptLanguage", "", ini) = "de-DE")
        End Using
    End Sub

    <Fact>
    Public Sub GetSoftwareInfoAnswersEachId()
        Using core As New Core()
            ' Ids 1202 and 77 come back in that order. The unknown 77 gets its number as its name,
            ' and the download URL is built from the closed-port ServerUrl in Config.ini.
            core.Send("GetSoftwareInfo", New With {.IDs = {1202, 77}})
            Dim apps = core.Receive("ResponseGetSoftwareInfo")("V")
            Assert.Equal(2, apps.Count())
            Assert.Equal("XPhone Manager", CStr(apps(0)("AppInfo")("LocalizedName")))
            Assert.Equal("http://127.0.0.1:9/download/1202?lang=en", CStr(apps(0)("UrlInfo")("DownloadUrl")))
            Assert.Equal("77", CStr(apps(1)("AppInfo")("Name")))
            ' A payload without IDs raises an exception that only shows in the log. The Foo round
            ' trip after it shows the core still answers.
            core.Send("GetSoftwareInfo", New With {.Other = 1})
            Core.WaitFor(Function() core.Log.Contains("NullReferenceException"))
            core.Send("Foo", Nothing)
            core.Receive("ResponseFoo")
        End Using
    End Sub

    <Fact>
    Public Sub DisplayPassportAccountShowsWindowByPackage()
        ' The web channel with a name that matches, so the core stays up.
        Dim online = Core.OnlineCaller(Self, ParentApp.MainModuleName(Self), "web")
        Using core As New Core(caller:=online)
            core.Send("DisplayPassportAccount", New With {.Topmost = 1})
            Assert.False(CBool(core.Receive("NotifyPassportActivatedStatusChanged")("V")("IsActive")))
            Assert.Contains("Passport account window (Topmost True)", core.Log)
        End Using
        ' The setting goes into Config.ini ahead of ServerUrl. With this package type the request
        ' shows the trial reminder instead of the account window.
        Using core As New Core(caller:=online, settings:="PackageType=Mobile_BoughtFree")
            core.Send("DisplayPassportAccount", New With {.Topmost = 0})
            core.Receive("NotifyPassportActivatedStatusChanged")
            Assert.Contains("trial reminder window (Topmost False): Restore backups to the phone; Import and export files; Record", core.Log)
            Assert.DoesNotContain("account window", core.Log)
        End Using
    End Sub

    <Fact>
    Public Sub DisplayRequestsReachPassport()
        Using core As New Core()
            ' Three requests are sent without waiting for replies. Only the log shows that each
            ' one was handled.
            core.Send("DisplayPurchase", New With {.Topmost = 1})
            core.Send("DisplayPassportMessage", New With {.Topmost = 0})
            core.Send("DisplayTrialReminder", New With {.Topmost = 0})
            Core.WaitFor(Function() core.Log.Contains("purchase window (Topmost True)") AndAlso core.Log.Contains("Passport messages displayed"))
            ' the reminder at start, then the one asked for
            Core.WaitFor(Function() Text.RegularExpressions.Regex.Matches(core.Log, "trial reminder window").Count = 2)
        End Using
    End Sub

    <Fact>
    Public Sub SubmitUserBehaviorDataQueuesFileForReport()
        Using core As New Core()
            ' Two files in the data folder and one in Home, outside it.
            Dim deleted = core.Data("first.txt"), kept = core.Data("second.txt"), outside = IO.Path.Combine(core.Home, "outside.txt")
            IO.File.WriteAllText(deleted, "first data")
            IO.File.WriteAllText(kept, "second data")
            IO.File.WriteAllText(outside, "outside data")
            ' The outside file is also marked for deletion, yet it is checked below and must still
            ' exist.
            core.Send("SubmitUserBehaviorData", New With {.File = outside, .DeleteAfterSubmit = 1})
            core.Send("SubmitUserBehaviorData", New With {.File = deleted, .DeleteAfterSubmit = 1})
            Assert.Equal(JTokenType.Null, core.Receive("ResponseSubmitUserBehaviorData")("V").Type)
            core.Send("SubmitUserBehaviorData", New With {.File = kept, .DeleteAfterSubmit = 0})
            core.Receive("ResponseSubmitUserBehaviorData")
            Assert.False(IO.File.Exists(deleted))
            Assert.True(IO.File.Exists(kept) AndAlso IO.File.Exists(outside))
            ' Report.txt holds the queued files' texts in the order sent, joined by LF.
            Core.WaitFor(Function() Core.Read(core.Data("Report.txt")).Contains("first data" & vbLf & "second data"))
        End Using
    End Sub

    <Fact>
    Public Sub DisplayFeedbackZipsLogsAndFiles()
        Using core As New Core()
            Dim given = core.Data("given.txt"), outside = IO.Path.Combine(core.Home, "outside.txt")
            IO.File.WriteAllText(given, "given")
            IO.File.WriteAllText(outside, "outside")
            ' An existing file, a missing one and one outside the data folder. The zip must hold
            ' only the two logs plus the first.
            core.Send("DisplayFeedback", New With {.Topmost = 0, .Files = {given, core.Data("missing.txt"), outside}})
            Core.WaitFor(Function() core.Log.Contains("Feedback submitted"))
            ' Single() demands exactly one zip in the data folder.
            Using zip = IO.Compression.ZipFile.OpenRead(IO.Directory.GetFiles(core.Data(""), "*.zip").Single())
                ' Ordinal order puts capitals first, giving CommUtilities.log, Core.log,
                ' given.txt.
                Assert.Equal({"CommUtilities.log", "Core.log", "given.txt"}, zip.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n, StringComparer.Ordinal))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CheckUpdatesComparesServedVersion()
        ' The lambda reads served at each request, so each reassignment changes the next answer.
        Dim served = "2.0.0"
        ' The served ServerUrl line comes before the closed-port one in Config.ini, and the test
        ' depends on the core using it.
        Using core As New Core(settings:=Core.Serve(Function() If(served Is Nothing, Nothing, Text.Encoding.UTF8.GetBytes(served))))
            ' The constructor already waited for CheckSilent, so the silent check against argument
            ' version 1.0.0 is logged by now.
            Assert.Contains("CheckSilent: version 2.0.0 is newer than 1.0.0", core.Log)
            served = "1.0.0"
            core.Send("CheckUpdates", New With {.Topmost = 0})
            Core.WaitFor(Function() core.Log.Contains("Check: version 1.0.0 is up to date"))
            ' Nothing makes the server answer 404.
            served = Nothing
            core.Send("CheckUpdates", New With {.Topmost = 0})
            Core.WaitFor(Function() core.Log.Contains("Check failed: The remote server returned an error: (404) Not Found."))
        End Using
    End Sub

    ' A copy of this test program, which stays up when run, as Plugin.exe in a new folder in folder.
    Private Shared Function InstallPlugin(folder As String) As String
        ' A GUID folder per call keeps copies apart. The copy is this test assembly, whose
        ' PluginStandIn sleeps 60 seconds.
        Dim exe = IO.Path.Combine(folder, Guid.NewGuid().ToString("N"), "Plugin.exe")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(exe))
        IO.File.Copy(GetType(CoreTests).Assembly.Location, exe)
        Return exe
    End Function

    ' The steps that LaunchPlugin reports up to Launched or Error, the last of each run.
    Private Shared Function Steps(core As Core, exe As String) As List(Of JToken)
        core.Send("LaunchPlugin", New With {.ID = 1202, .ExceFile = exe, .Type = "tool", .Argument = "run"})
        Dim list As New List(Of JToken)
        Do
            ' The response's V holds an inner K/V status pair.
            Dim stat = core.Receive("ResponseLaunchPlugin")("V")("V")
            ' Repeated statuses with the same key, such as progress reports, collapse to the last
            ' one, so each step appears once.
            If list.Count > 0 AndAlso CStr(list.Last()("K")) = CStr(stat("K")) Then list.RemoveAt(list.Count - 1)
            list.Add(stat)
        Loop Until {"Launched", "Error"}.Contains(CStr(list.Last()("K")))
        Return list
    End Function

    <Fact>
    Public Sub InstalledPluginIsLaunchedAndEndedWithCore()
        Using core As New Core()
            ' The copy lies under Home but not in the data folder, so the only step is an Error
            ' with ProcessId 0.
            Dim outside = Steps(core, InstallPlugin(core.Home)).Single()("V")
            Assert.Equal(0, CInt(outside("ProcessId")))
            Assert.Contains("Not in the data folder", CStr(outside("Error")))
            ' Inside the data folder the single step is Launched, carrying the plugin's process
            ' id.
            Dim plugin = Process.GetProcessById(CInt(Steps(core, InstallPlugin(core.Data(""))).Single()("V")("ProcessId")))
            Assert.False(plugin.HasExited)
            ' Closing the socket ends the core, which in turn ends the plugin it started.
            core.Socket.Close()
            Assert.True(core.Exited())
            Assert.Contains("Connection disconnected, exit core service", core.Log)
            Assert.True(plugin.WaitForExit(5000))
        End Using
    End Sub

    <Fact>
    Public Sub MissingPluginIsDownloadedInstalledAndLaunched()
        ' Nothing answers 404 until bytes is set. The lambda reads it at each request.
        Dim bytes As Byte() = Nothing
        Using core As New Core(settings:=Core.Serve(Function() bytes))
            ' The zip sits next to the GUID folder and holds Plugin.exe at its root. Deleting the
            ' folder then leaves the plugin missing, so it must be downloaded.
            Dim exe = InstallPlugin(core.Data("")), zip = IO.Path.GetDirectoryName(exe) & ".zip"
            IO.Compression.ZipFile.CreateFromDirectory(IO.Path.GetDirectoryName(exe), zip)
            bytes = IO.File.ReadAllBytes(zip)
            IO.Directory.Delete(IO.Path.GetDirectoryName(exe), True)
            Dim list = Steps(core, exe)
            Assert.Equal({"Updating", "Requesting", "Downloading", "DownloadCompleted", "Installing", "Launched"}, list.Select(Function(s) CStr(s("K"))))
            ' Step 2 is Downloading, and its last kept report shows 100.
            Assert.Equal(100, CInt(list(2)("V")("Progress")))
            ' /proc/<pid>/cmdline shows the path only once the new process has exec'd, so it is
            ' polled.
            Core.WaitFor(Function() IO.File.ReadAllText("/proc/" & CInt(list(5)("V")("ProcessId")) & "/cmdline").Contains(exe)) ' once it has exec'd
        End Using
    End Sub

    <Fact>
    Public Sub FailedPluginDownloadIsReported()
        Using core As New Core()
            ' The default ServerUrl points at port 9, which is closed, so the request is refused.
            Dim list = Steps(core, core.Data("Plugin.exe"))
            Assert.Equal({"Updating", "Requesting", "Error"}, list.Select(Function(s) CStr(s("K"))))
            Assert.Contains("refused", CStr(list(2)("V")("Error")))
            ' A path in Home, outside the data folder, fails at once without any download steps.
            Assert.Contains("data folder", CStr(Steps(core, IO.Path.Combine(core.Home, "Plugin.exe")).Single()("V")("Error")))
            core.Send("Foo", Nothing)
            core.Receive("ResponseFoo")
        End Using
    End Sub
End Class

Imports Zenvitor.CommUtilities
Imports Zenvitor.CommUtilities.CommInfo
Imports Zenvitor.EasyWebsocket
Imports Zenvitor.CommUtilities.Native
Imports Newtonsoft.Json.Linq

Public Class MainWindow
    ''' <summary>
    ''' Parsed launcher arguments, filled only when the verified JSON's "caller" value starts with
    ''' "arg"; the constructor rejects the run unless they pass IsValidLauncherProcess.
    ''' </summary>
    Private m_online_args As Zenvitor.CommUtilities.OnlineApp.ArgumentInfo = Nothing
    ''' <summary>
    ''' Set only once online arguments validate. It stops OnShown from opening the trial reminder.
    ''' </summary>
    Private m_launched_by_online As Boolean = False
    ''' <summary>
    ''' Raw "caller" string when it starts with "UmlimitedArgs". It is passed whole to
    ''' NativeUnlimited.AuthorizeCheck before AppInfo.Init runs.
    ''' </summary>
    Private m_unlimited_args As String = String.Empty
    ''' <summary>
    ''' Server that every client message arrives through and every outgoing message is broadcast
    ''' from. It stays Nothing until the end of the constructor, and SendMessage checks for that.
    ''' </summary>
    Private m_easy_websocket As Zenvitor.EasyWebsocket.EasyWebsocket = Nothing
    ''' <summary>
    ''' Process IDs of the plugins StartPluginProcess started, so ExitApplication can kill each of
    ''' them before the process ends.
    ''' </summary>
    Private m_launched_plugins As New List(Of Integer)
    ''' <summary>
    ''' Guard flag for DisplayPassportTrialReminder. It is set before the window is shown and
    ''' cleared again when the method returns.
    ''' </summary>
    Private m_did_display_trial_reminder As Boolean = False

    <STAThread()>
    Public Shared Sub Main()
        ' The form only hosts the message loop and the thread that Me.Invoke targets. HideWindow
        ' keeps it invisible while it runs.
        Application.Run(New MainWindow())
    End Sub

    ''' <summary>
    ''' Shrinks the form to 1x1 pixels, makes it fully transparent and keeps it out of the taskbar.
    ''' The window still exists, so OnShown fires and Invoke has a handle to marshal to, but the
    ''' user never sees it.
    ''' </summary>
    Private Sub HideWindow()
        Me.Size = New Size(1, 1)
        Me.Opacity = 0
        Me.ShowInTaskbar = False
        Me.Icon = My.Resources.logo
        Me.Text = My.Application.Info.ProductName
        Me.TopMost = True
    End Sub

    Public Sub New()
        ' Becomes True only when an "arg=" argument passes the hash check and names a parent
        ' process whose executable file name matches the live process with that ID.
        Dim parse_ok As Boolean = False
        ' DPI awareness is set before InitializeComponent so that the form and its controls are
        ' created under the chosen DPI mode.
        DpiHelper.SetDpiAware()

        Me.InitializeComponent()
        Me.HideWindow()

        Dim args = Environment.GetCommandLineArgs
        Try
            If args IsNot Nothing Then
                ' Only arguments that start with "arg=" are examined; others are ignored. If
                ' several match, each one overwrites the Config values written by the one before.
                For Each arg As String In args
                    If arg.StartsWith("arg=") Then
                        Logger.Log.i(String.Format("Args: {0}", arg))
                        ' The whole argument is parsed as a query string, so
                        ' "arg=<payload>&hash=<digest>" gives the two keys read below.
                        Dim map As Dictionary(Of Object, Object) = Utils.ParseQueryStringToDictionary(arg)
                        If map IsNot Nothing Then
                            Dim arg_value As Object = Utils.GetValueFromDictionary(map, "arg", "")
                            Dim hash_value As Object = Utils.GetValueFromDictionary(map, "hash", "")
                            ' The payload is accepted only if the 32-character MD5 of the payload
                            ' plus a fixed salt equals the "hash" value. A payload edited without
                            ' the salt therefore fails and falls to the warning branch.
                            If Utils.MD5(arg_value & "<ARG_HASH_SALT>", 32) = hash_value Then
                                ' The verified payload is Base64 text holding JSON. Missing keys
                                ' fall back to the defaults given, such as "en" for lang and 0 for
                                ' the numeric fields.
                                Dim json = Utils.ParseJson(Utils.Base64.Decode(arg_value))
                                Config.ParentAppLang = CStr(Utils.GetJsonValueFromKey(json, "lang", "en"))
                                Config.ParentAppVersion = CStr(Utils.GetJsonValueFromKey(json, "version", ""))
                                Config.ParentWindowHandle = CInt(Utils.GetJsonValueFromKey(json, "ptr", 0))
                                Config.ParentProcessID = CInt(Utils.GetJsonValueFromKey(json, "pid", 0))
                                Config.ParentTCPPort = CInt(Utils.GetJsonValueFromKey(json, "port", 0))
                                Config.ParentProcessFileName = CStr(Utils.GetJsonValueFromKey(json, "name", ""))

                                ' The claimed parent must still be running, and its main module's
                                ' file name must match "name" case-insensitively. Otherwise
                                ' parse_ok stays False and the process is ended below.
                                Dim parent_process = Utils.GetProcessByID(Config.ParentProcessID)
                                If parent_process Is Nothing OrElse Config.ParentProcessFileName.ToLower <> IO.Path.GetFileName(parent_process.MainModule.FileName).ToLower Then
                                    Logger.Log.w(String.Format("Kill invalid process: {0}", Config.ParentProcessID))
                                Else : parse_ok = True
                                End If

                                ' The optional "caller" string picks one extra mode by prefix:
                                ' "arg…" yields online launcher arguments and "UmlimitedArgs…" is
                                ' kept for authorization. Any other value is ignored.
                                Dim caller = CStr(Utils.GetJsonValueFromKey(json, "caller", ""))
                                If Not String.IsNullOrEmpty(caller) Then
                                    If caller.StartsWith("arg") Then
                                        m_online_args = OnlineApp.ParseArguments(caller)
                                    End If
                                    If caller.StartsWith("UmlimitedArgs") Then
                                        m_unlimited_args = caller
                                    End If
                                End If
                            Else
                                Logger.Log.w(String.Format("Invalid args hash: {0}", Config.ParentProcessID))
                            End If
                        End If
                    End If
                Next
            Else
                Logger.Log.w(String.Format("Invalid args passed"))
                Console.WriteLine(String.Format("Invalid args passed"))
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        ' With no verified argument the claimed parent process is killed and End stops this
        ' process at once. None of the later setup runs.
        If Not parse_ok Then
            Utils.KillProcess(Config.ParentProcessID)
            End
        End If

        ' The INI value is the default app type. A validated online launch replaces it with the
        ' launcher's channel just below.
        Config.AppType = Utils.INI.GetINI("Main", "AppType", "", Config.ConfigFile)

        Try
            If m_online_args IsNot Nothing Then
                Logger.Log.i(String.Format("OnlineArgs: {0}", m_online_args.GetRaw))
                ' Online arguments that fail the launcher check end the run the same way as a bad
                ' hash: the parent is killed and then End.
                If Not m_online_args.IsValidLauncherProcess Then
                    Logger.Log.w("Invalid online args, exit")
                    Utils.KillProcess(Config.ParentProcessID)
                    End
                Else
                    m_launched_by_online = True
                    Config.AppType = m_online_args.Channel
                End If
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Try
            If Not String.IsNullOrEmpty(m_unlimited_args) Then
                ' Authorization must run before AppInfo.Init so that the logged
                ' Unlimited.Authorized value reflects the supplied arguments.
                Zenvitor.CommUtilities.Native.Unlimited.NativeUnlimited.AuthorizeCheck(True, m_unlimited_args)
            End If
            ' The icon is assigned before Init, presumably so that Init can use it.
            AppInfo.Icon = Me.Icon
            AppInfo.Init()
            Logger.Log.i(String.Format("Unlimited authorized: {0}", Zenvitor.CommUtilities.Unlimited.Unlimited.Authorized))
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Logger.Log.i("AppType: " & Zenvitor.CommUtilities.CommInfo.AppInfo.AppType)
        Logger.Log.i("PackageType: " & Zenvitor.CommUtilities.CommInfo.AppInfo.PackageType)

        ' Passport events are wired before the websocket starts, so any notification they raise is
        ' broadcast once clients connect.
        AddHandler Zenvitor.CommUtilities.Native.Passport.Passport.Instance.OnPassportAccountWillExpire, AddressOf OnPassportAccountWillExpire
        AddHandler Zenvitor.CommUtilities.Native.Passport.Passport.Instance.OnPassportActivatedStatusChanged, AddressOf OnPassportActivatedStatusChanged
        AddHandler Zenvitor.CommUtilities.Native.Passport.Passport.Instance.OnPassportModalWindowClosed, AddressOf OnPassportModalWindowClosed
        AddHandler Zenvitor.CommUtilities.Native.Passport.Passport.Instance.OnPassportLoginedStatusChanged, AddressOf OnPassportLoginedStatusChanged
        AddHandler Zenvitor.CommUtilities.Native.Passport.Passport.Instance.OnPassportMessageAvaliable, AddressOf OnPassportMessageAvaliable

        m_easy_websocket = New Zenvitor.EasyWebsocket.EasyWebsocket
        ' Ports are tried in the configured order and the loop stops at the first server that
        ' starts. If none starts, m_easy_websocket keeps a server that is not listening, and its
        ' Port is what the handshake reports.
        For Each port As Integer In Config.WebsocketPorts
            Dim start_ok = m_easy_websocket.StartServer(port, Sub(ss, ee)
                                                                  ' This callback replies with a broadcast "Handshake"
                                                                  ' message carrying the port, the PID, app info, URL
                                                                  ' info and passport info.
                                                                  SendMessage(GetSocketCommInfo("Handshake"))
                                                              End Sub,
                                                        Sub(ss, ee)
                                                            Logger.Log.e(ee)
                                                        End Sub,
                                                        Sub(ss, ee)
                                                            ' When a connection drops, this callback kills the
                                                            ' launched plugins and ends the process, so the
                                                            ' service lives only as long as its client
                                                            ' connection.
                                                            ExitApplication("Connection disconnected, exit core service")
                                                        End Sub,
                                                        AddressOf OnEasyWebsocketDataReceived,
                                                        Sub(ss, ee)
                                                        End Sub)
            If start_ok Then Exit For
        Next
    End Sub

    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        ' Shared CommInfo and CommNative resources are disposed after the base handler runs. This
        ' happens even if a handler set e.Cancel.
        MyBase.OnClosing(e)
        Zenvitor.CommUtilities.CommInfo.Dispose()
        Zenvitor.CommUtilities.Native.CommNative.Dispose()
    End Sub

    Protected Overrides Sub OnShown(e As System.EventArgs)
        MyBase.OnShown(e)
        Try
            ' Startup work runs inside one Try, so a failure here is only logged and the trial
            ' reminder and update check below still run.
            Me.UpdateHttpAcceptLanguageForXPhone()
            ' SaveReportData runs every 10 000 ms and DetectParentProcess every 3 000 ms, which is
            ' how the service notices within about three seconds that its parent has gone.
            Utils.ScheduledTimerWithInterval(1000 * 10, True, AddressOf SaveReportData)
            Utils.ScheduledTimerWithInterval(1000 * 3, True, AddressOf DetectParentProcess)
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        ' Online launches skip the startup reminder, though a client can still request it later
        ' with "DisplayTrialReminder".
        If Not m_launched_by_online Then
            Me.DisplayPassportTrialReminder(True)
        End If
        Zenvitor.CommUtilities.Native.Updater.CheckSilent()
    End Sub

    Private Sub UpdateHttpAcceptLanguageForXPhone()
        ' The current Accept-Language value is written to the XPhone section of the XPhone config
        ' file. It is refreshed here and after every "ChangeLaunage" message.
        Dim http_lang As String = Utils.GetHttpAcceptLanguage
        Utils.INI.WriteINI("XPhone", "HttpAcceptLanguage", http_lang, Config.XPhoneConfigFile)
    End Sub

    Private Sub SendMessage(obj As Object)
        If m_easy_websocket IsNot Nothing Then
            ' The object is serialized by EasyWebsocket.GetMessage and sent to every connected
            ' client, not just the client whose request produced it.
            Dim raw = Zenvitor.EasyWebsocket.EasyWebsocket.GetMessage(obj)
            m_easy_websocket.BroadcastToClient(raw)
        End If
    End Sub

    Private Sub DisplayPassportTrialReminder(topmost As Boolean)
        If Not m_did_display_trial_reminder Then
            m_did_display_trial_reminder = True
            ' Both branches pass the same three localized feature names to InitLimited and then
            ' open the limited window.
            If Zenvitor.CommUtilities.CommInfo.AppInfo.PackageType = Zenvitor.CommUtilities.enumPackageType.Mobile_BoughtFree Then
                Dim list_pros As New List(Of String) From { _
                    Lang.GetComm("PMRestore"), _
                    Lang.GetComm("PMImportExportFile"), _
                    Lang.GetComm("PMRecordAndroidIosScreen")
                }
                Dim list_bens As New List(Of String)
                list_bens.Add(Lang.GetComm("Benefits4"))

                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.InitLimited(list_pros)
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLimitedWindow(True, Nothing)
            Else
                Dim list_pros As New List(Of String) From { _
                    Lang.GetComm("PMRestore"), _
                    Lang.GetComm("PMImportExportFile"), _
                    Lang.GetComm("PMRecordAndroidIosScreen")
                }
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.InitLimited(list_pros)
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLimitedWindow(True, Nothing)
            End If
        End If
        m_did_display_trial_reminder = False
    End Sub

#Region "Timers"
    ''' <summary>
    ''' Saves report data on the 10-second timer. It returns False on every tick.
    ''' </summary>
    Private Function SaveReportData(total_interval As Long) As Boolean
        Zenvitor.CommUtilities.Report.SaveReport()
        Return False
    End Function

    ''' <summary>
    ''' Runs the same check the constructor made: the parent PID must still exist with the same
    ''' executable file name, compared case-insensitively. If not, the application exits.
    ''' </summary>
    Private Function DetectParentProcess(total_interval As Long) As Boolean
        Dim parent_process = Utils.GetProcessByID(Config.ParentProcessID)
        If parent_process Is Nothing OrElse IO.Path.GetFileName(parent_process.MainModule.FileName).ToLower() <> Config.ParentProcessFileName.ToLower Then
            ExitApplication("Invalid process, exit core service")
            ' True is returned only on the exit path. Since ExitApplication ends the process with
            ' End, this return is not normally reached.
            Return True
        End If
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Kills every recorded plugin PID and logs the reason. End sits in Finally, so the process
    ''' terminates even if a kill throws, and the exception is swallowed.
    ''' </summary>
    Private Sub ExitApplication(reason)
        Try
            For Each pid As Integer In m_launched_plugins
                Utils.KillProcess(pid)
            Next
            Logger.Log.i(reason)
        Catch ex As Exception
        Finally
            End
        End Try
    End Sub

    Private Function GetSocketCommInfo(key As String) As Object

        ' The URL dictionary from UrlInfo gets two iTunes entries added. Add throws if UrlInfo
        ' already holds either key.
        Dim url_info = Zenvitor.CommUtilities.CommInfo.UrlInfo.ToDictionary(False)
        url_info.Add("iTunesPageUrl", Lang.GetComm("iTunesDownloadPageUrl"))
        url_info.Add("iTunesDownloadUrl", "https://download.vendor.example/down.php?softid=itunes")
        ' Reply shape shared with clients: K holds the message key and V holds the port, this
        ' process's PID, app info, URL info and the passport dictionary.
        Return New With {.K = key, .V = New With {.Port = m_easy_websocket.Port, .PID = Process.GetCurrentProcess().Id,
                      .AppInfo = New With {
                          .AppID = CommNative.CommAppInfo.AppID,
                          .Name = CommNative.CommAppInfo.Name,
                          .LocalizedName = CommNative.CommAppInfo.LocalizedName,
                          .GUID = CommNative.CommAppInfo.GUID,
                          .OSLanguage = CommNative.CommAppInfo.OSLanguage,
                          .UserName = CommNative.CommAppInfo.UserName,
                          .DisplayCartButton = CommNative.CommAppInfo.AppType.ToLower = "vol-ging"
                      },
                      .UrlInfo = url_info,
                      .PassportInfo = Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ToDictionary
                      }}
    End Function

    ''' <summary>
    ''' Handles every client request. It extracts the JSON, reads K (the command) and V (its
    ''' parameters), and replies under "Response" plus the key. For example, "CheckUpdates" is
    ''' answered as "ResponseCheckUpdates".
    ''' </summary>
    Private Sub OnEasyWebsocketDataReceived(sessionID As String, message As String)
        ' The greedy pattern keeps everything from the first "{" to the last "}". For example,
        ' "x{"K":"A"}y" becomes {"K":"A"} and any framing around it is dropped.
        message = Utils.RegexGet(message, "{[\s\S]+}")
        If Not String.IsNullOrEmpty(message) Then
            Dim json = Utils.ParseJson(message)
            ' A missing K gives an empty key, so the request reaches Case Else and the reply key
            ' is just "Response".
            Dim key As String = Utils.GetJsonValueFromKey(json, "K", "")
            Dim value = json("V")
            Dim response_key As String = "Response" & key

            ' Invoke runs the handler on the window's thread and blocks the receiving thread until
            ' it finishes, so commands run one at a time in arrival order.
            Me.Invoke(Sub()
                          Select Case key
                              Case "ChangeLaunage"
                                  ' The language defaults to "English" when Lang is absent.
                                  ' AppInfo.Update refreshes the localized info before the reply
                                  ' is built from it.
                                  Config.ParentAppLang = CStr(Utils.GetJsonValueFromKey(CType(value, JObject), "Lang", "English"))
                                  AppInfo.Update()
                                  Me.SendMessage(Me.GetSocketCommInfo(response_key))
                                  Me.UpdateHttpAcceptLanguageForXPhone()
                              Case "DisplayPassportAccount"
                                  ' Most Display commands copy the "1"/"0" Topmost flag into
                                  ' CommWindowInfo before opening their window. Anything other
                                  ' than "1" counts as False.
                                  CommNative.CommWindowInfo.Topmost = Utils.GetJsonValueFromKey(CType(value, JObject), "Topmost", "0") = "1"
                                  ' For the Mobile_BoughtFree package, an inactive passport gets
                                  ' the trial reminder instead of the account window. Every other
                                  ' package always gets the account window.
                                  If Zenvitor.CommUtilities.Native.CommNative.CommAppInfo.PackageType = Zenvitor.CommUtilities.Native.enumPackageType.Mobile_BoughtFree Then
                                      If Zenvitor.CommUtilities.Native.Passport.Passport.Instance.IsActive Then
                                          Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowAccountWindow(False)
                                      Else
                                          Me.DisplayPassportTrialReminder(Me.TopMost)
                                      End If
                                  Else
                                      Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowAccountWindow(False)
                                  End If
                              Case "DisplayPurchase"
                                  CommNative.CommWindowInfo.Topmost = Utils.GetJsonValueFromKey(CType(value, JObject), "Topmost", "0") = "1"
                                  Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowInternalPurchaseWindow(0, "", "")
                              Case "DisplayPassportMessage"
                                  CommNative.CommWindowInfo.Topmost = Utils.GetJsonValueFromKey(CType(value, JObject), "Topmost", "0") = "1"
                                  Zenvitor.CommUtilities.Passport.Passport.Instance.DisplayPassportMessage()
                              Case "DisplayTrialReminder"
                                  Dim topmost = Utils.GetJsonValueFromKey(CType(value, JObject), "Topmost", "0") = "1"
                                  Me.DisplayPassportTrialReminder(topmost)
                              Case "DisplayFeedback"
                                  CommNative.CommWindowInfo.Topmost = Utils.GetJsonValueFromKey(CType(value, JObject), "Topmost", "0") = "1"
                                  ' The core and shared-utility logs are always attached. Files
                                  ' listed in V.Files are added only if they resolve inside the
                                  ' data folder, and the rest are skipped without an error.
                                  Zenvitor.CommUtilities.Native.Feedback.AddLogFile(Config.CoreLogFile)
                                  Zenvitor.CommUtilities.Native.Feedback.AddLogFile(Zenvitor.CommUtilities.Config.CommUtilitiesLogFile)
                                  Dim files = Utils.GetJsonValueFromKey(json, {"V", "Files"})
                                  If files IsNot Nothing Then
                                      For Each f As String In files
                                          If Me.IsInDataFolder(f) Then Zenvitor.CommUtilities.Native.Feedback.AddLogFile(f)
                                      Next
                                  End If
                                  Zenvitor.CommUtilities.Native.Feedback.SubmitFeedback()
                              Case "CheckUpdates"
                                  CommNative.CommWindowInfo.Topmost = Utils.GetJsonValueFromKey(CType(value, JObject), "Topmost", "0") = "1"
                                  Zenvitor.CommUtilities.Native.Updater.Check()
                              Case "SubmitUserBehaviorData"
                                  ' A file outside the data folder throws instead of being
                                  ' submitted. In that case no "Response…" message is sent for the
                                  ' request.
                                  Dim file = Utils.GetJsonValueFromKey(CType(value, JObject), "File", "")
                                  Dim delete = Utils.GetJsonValueFromKey(CType(value, JObject), "DeleteAfterSubmit", "0") = "1"
                                  If Not Me.IsInDataFolder(file) Then Throw New UnauthorizedAccessException("Not in the data folder: " & file)
                                  Zenvitor.CommUtilities.Report.SubmitUserBehaviorData(file, delete)
                                  Dim socket_data = New With {.K = response_key, .V = Nothing}
                                  Me.SendMessage(socket_data)
                              Case "GetSoftwareInfo"
                                  ' Each ID in V.IDs is converted to Integer. The reply lists, in
                                  ' request order, each app's ID, name, localized name and URL
                                  ' info.
                                  Dim ids = Utils.GetJsonValueFromKey(json, {"V", "IDs"})
                                  Dim apps As New List(Of Object)
                                  For Each id In ids
                                      Dim app_info = AppInfo.GetCommAppInfo(CInt(id))
                                      apps.Add(New With {.AppInfo = New With {.AppID = app_info.AppID, .Name = app_info.Name, .LocalizedName = app_info.LocalizedName}, .UrlInfo = AppInfo.GetCommUrlInfo(CInt(id))})
                                  Next
                                  Dim socket_data = New With {.K = response_key, .V = apps}
                                  Me.SendMessage(socket_data)
                              Case "LaunchPlugin"
                                  Dim id As Object = Utils.GetJsonValueFromKey(CType(value, JObject), "ID", "0")
                                  Dim exe_file As Object = Utils.GetJsonValueFromKey(CType(value, JObject), "ExceFile", "")
                                  Dim plugin_type As Object = Utils.GetJsonValueFromKey(CType(value, JObject), "Type", "")
                                  Dim plugin_arg As Object = Utils.GetJsonValueFromKey(CType(value, JObject), "Argument", "")
                                  ' The plugin is created with English as its language whatever
                                  ' the current setting is. ID, ExceFile and Type are echoed back
                                  ' in every progress message so that the client can match the
                                  ' replies.
                                  Dim plugin As New AppPlugin(CType(id, CommProduct.enumProductID), CType(plugin_type, String), exe_file, "English", "")
                                  Dim main_dict As New Dictionary(Of String, Object)
                                  Me.SetDict(main_dict, "ID", id)
                                  Me.SetDict(main_dict, "ExceFile", exe_file)
                                  Me.SetDict(main_dict, "Type", plugin_type)
                                  ' One stat_dict and one main_dict are shared by every event
                                  ' handler below. Each event overwrites K and V, and Requesting
                                  ' sets only K, so a V left by an earlier event stays in that
                                  ' message.
                                  Dim stat_dict As New Dictionary(Of String, Object)
                                  AddHandler plugin.OnRequesting, Sub(ss, ee)
                                                                      Me.SetDict(stat_dict, "K", "Requesting")
                                                                      Me.SetDict(main_dict, "V", stat_dict)
                                                                      Me.SendMessage(New With {.K = response_key, .V = main_dict})
                                                                  End Sub
                                  AddHandler plugin.OnDownloadProgressChanged, Sub(ss As Object, ee As Zenvitor.CommUtilities.EasyHttp.ProgressChangedEventArgs)
                                                                                   Me.SetDict(stat_dict, "K", "Downloading")
                                                                                   Me.SetDict(stat_dict, "V", New With {.TotalBytes = ee.TotalBytes, .ProcessedBytes = ee.ProcessedBytes, .AverageSpeed = ee.AverageSpeed, .InstantaneousSpeed = ee.InstantaneousSpeed, .Progress = ee.ProgressPercentage, .DownloadUrl = ee.DownloadUrl, .ResponseUrl = ee.ResponseUrl})
                                                                                   Me.SetDict(main_dict, "V", stat_dict)
                                                                                   Me.SendMessage(New With {.K = response_key, .V = main_dict})
                                                                               End Sub
                                  AddHandler plugin.OnDownloadCompleted, Sub(ss As Object, ee As Zenvitor.CommUtilities.EasyHttp.CompletedEventArgs)
                                                                             Me.SetDict(stat_dict, "K", "DownloadCompleted")
                                                                             Me.SetDict(stat_dict, "V", New With {.FileName = ee.FileName})
                                                                             Me.SetDict(main_dict, "V", stat_dict)
                                                                             Me.SendMessage(New With {.K = response_key, .V = main_dict})
                                                                         End Sub
                                  AddHandler plugin.OnInstalling, Sub(ss, ee)
                                                                      Me.SetDict(stat_dict, "K", "Installing")
                                                                      Me.SetDict(stat_dict, "V", New With {.InstallDir = plugin.InstallDir})
                                                                      Me.SetDict(main_dict, "V", stat_dict)
                                                                      Me.SendMessage(New With {.K = response_key, .V = main_dict})
                                                                  End Sub
                                  ' After installation the plugin is launched and the reply
                                  ' carries its PID, or 0 with an error text when it could not be
                                  ' started.
                                  AddHandler plugin.OnInstallCompleted, Sub(ss, ee)
                                                                            Dim exce As Exception = Nothing
                                                                            Dim proc = Me.StartPluginProcess(exe_file, plugin_arg, exce)
                                                                            Me.SetDict(stat_dict, "K", "Launched")
                                                                            Me.SetDict(stat_dict, "V", New With {.ProcessId = If(proc IsNot Nothing, proc.Id, 0), .Error = If(exce IsNot Nothing, exce.Message, String.Empty)})
                                                                            Me.SetDict(main_dict, "V", stat_dict)
                                                                            Me.SendMessage(New With {.K = response_key, .V = main_dict})
                                                                        End Sub

                                  AddHandler plugin.OnError, Sub(ss, ee)
                                                                 Me.SetDict(stat_dict, "K", "Error")
                                                                 Me.SetDict(stat_dict, "V", New With {.Error = ee.Message})
                                                                 Me.SetDict(main_dict, "V", stat_dict)
                                                                 Me.SendMessage(New With {.K = response_key, .V = main_dict})
                                                             End Sub
                                  ' Updating starts only when the plugin reports it needs an
                                  ' update and its executable lies in the data folder. Launch then
                                  ' happens in OnInstallCompleted. Otherwise the existing file is
                                  ' launched at once.
                                  If plugin.NeedUpdate AndAlso Me.IsInDataFolder(exe_file) Then
                                      Me.SetDict(stat_dict, "K", "Updating")
                                      Me.SetDict(main_dict, "V", stat_dict)
                                      Me.SendMessage(New With {.K = response_key, .V = main_dict})
                                      plugin.Update()
                                  Else
                                      Dim launch_exce As Exception = Nothing
                                      ' A missing file yields ProcessId 0 with an empty Error. A
                                      ' path outside the data folder or a failed Start yields 0
                                      ' with that exception's message.
                                      Dim launch_proc As Process = Me.StartPluginProcess(exe_file, plugin_arg, launch_exce)
                                      Me.SetDict(stat_dict, "K", "Launched")
                                      Me.SetDict(stat_dict, "V", New With {.ProcessId = If(launch_proc IsNot Nothing, launch_proc.Id, 0),
                                                                           .Error = If(launch_exce IsNot Nothing, launch_exce.Message, String.Empty)})
                                      Me.SetDict(main_dict, "V", stat_dict)
                                      Me.SendMessage(New With {.K = response_key, .V = main_dict})
                                  End If
                              Case Else
                                  Me.SendMessage(New With {.K = response_key, .V = New With {.Error = "Unknown command"}})
                          End Select
                      End Sub)
        Else
            Logger.Log.w(String.Format("Invalid Format: {0}", message))
        End If
    End Sub

    ''' <summary>
    ''' Returns the started process or Nothing. The ByRef exception is set only when the path is
    ''' outside the data folder or Start throws. A file that does not exist returns Nothing with no
    ''' exception.
    ''' </summary>
    Private Function StartPluginProcess(fileName As String, args As String, ByRef exception As Exception) As Diagnostics.Process
        If Not Me.IsInDataFolder(fileName) Then
            exception = New UnauthorizedAccessException("Not in the data folder: " & fileName)
            Return Nothing
        End If
        If Not IO.File.Exists(fileName) Then Return Nothing
        Dim proc As New Process
        Try
            proc.StartInfo.FileName = fileName
            proc.StartInfo.Arguments = args
            proc.Start()
            ' The PID is recorded so ExitApplication can kill the plugin when this service exits.
            m_launched_plugins.Add(proc.Id)
            Return proc
        Catch ex As Exception
            exception = ex
        End Try
        Return Nothing
    End Function

    ' Files that a message names must lie in the data folder, beside the core's log.
    Private Function IsInDataFolder(file As String) As Boolean
        ' GetFullPath resolves ".." first, and the trailing separator stops a sibling folder from
        ' matching. With the log in C:\Data, C:\Data\a.log passes, while C:\Data2\a.log and
        ' C:\Data\..\x.exe fail.
        Return IO.Path.GetFullPath(file).StartsWith(IO.Path.GetDirectoryName(Config.CoreLogFile) & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Sets or replaces one key. Unlike Add, it does not throw when the key already exists, which
    ''' lets the shared progress dictionaries be rewritten on each event.
    ''' </summary>
    Private Sub SetDict(ByRef Dict As Dictionary(Of String, Object), K As String, V As Object)
        If Dict.ContainsKey(K) Then
            Dict(K) = V
        Else
            Dict.Add(K, V)
        End If
    End Sub

    Private Sub OnPassportAccountWillExpire(ByVal sender As Zenvitor.CommUtilities.Native.Passport.Passport, ByVal remainDays As Integer)
        ' The fresh passport dictionary gets RemainDays added and is broadcast as
        ' "NotifyPassportAccountWillExpire".
        Dim pp_dict As Dictionary(Of String, Object) = Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ToDictionary()
        pp_dict.Add("RemainDays", remainDays)
        Dim raw_message = New With {.K = "NotifyPassportAccountWillExpire", .V = pp_dict}
        Me.SendMessage(raw_message)
    End Sub

    Private Sub OnPassportMessageAvaliable(ByVal sender As Zenvitor.CommUtilities.Native.Passport.Passport, ByVal newMessageCount As Integer)
        ' Only a positive count is broadcast, so a report of zero new messages sends nothing.
        If newMessageCount > 0 Then
            Dim raw_message = New With {.K = "NotifyPassportMessageAvaliable", .V = New With {.Count = newMessageCount}}
            Me.SendMessage(raw_message)
        End If
    End Sub

    Private Sub OnPassportActivatedStatusChanged(ByVal sender As Zenvitor.CommUtilities.Native.Passport.Passport, ByVal e As EventArgs)
        ' The current passport dictionary is sent before RefreshPassportInfo runs, so clients
        ' receive the values as they stood when the event fired.
        Dim raw_message = New With {.K = "NotifyPassportActivatedStatusChanged", .V = Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ToDictionary}
        Me.SendMessage(raw_message)
        Zenvitor.CommUtilities.Passport.Passport.Instance.RefreshPassportInfo()
    End Sub

    Private Sub OnPassportLoginedStatusChanged(ByVal sender As Zenvitor.CommUtilities.Native.Passport.Passport, ByVal e As EventArgs)
        ' A login change is broadcast under the same key as an activation change, followed by the
        ' same refresh.
        Dim raw_message = New With {.K = "NotifyPassportActivatedStatusChanged", .V = Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ToDictionary}
        Me.SendMessage(raw_message)
        Zenvitor.CommUtilities.Passport.Passport.Instance.RefreshPassportInfo()
    End Sub

    Private Sub OnPassportModalWindowClosed(ByVal sender As Zenvitor.CommUtilities.Native.Passport.Passport, ByVal e As EventArgs)
        ' Closing a passport window sends the same status notification with the current
        ' dictionary, but unlike the two handlers above it does not refresh passport info.
        Dim raw_message = New With {.K = "NotifyPassportActivatedStatusChanged", .V = Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ToDictionary}
        Me.SendMessage(raw_message)
    End Sub
End Class

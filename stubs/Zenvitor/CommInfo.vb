' Small working replacement for the maker's shared library (Zenvitor), which can't be had.
Namespace CommUtilities
    Public Enum enumPackageType
        [Default]
        Mobile_BoughtFree
    End Enum

    Public Class CommProduct
        Public Enum enumProductID
            ValneNex = 1201
            XPhone = 1202
        End Enum
    End Class

    Public Class DpiHelper
        ' Mono needs nothing here.
        Public Shared Sub SetDpiAware()
        End Sub
    End Class

    Public Class CommInfo
        ' Mono holds nothing here that needs freeing.
        Public Shared Sub Dispose()
        End Sub

        Public Class AppInfo
            Public Shared Icon As Drawing.Icon

            Public Shared ReadOnly Property AppType As String
                Get
                    Return Native.CommNative.CommAppInfo.AppType
                End Get
            End Property

            Public Shared ReadOnly Property PackageType As enumPackageType
                Get
                    Return Native.CommNative.CommAppInfo.PackageType
                End Get
            End Property

            ' This program's info into CommNative.CommAppInfo; its GUID is kept in Config.ini.
            Public Shared Sub Init()
                Dim guid = Utils.INI.GetINI("Main", "GUID", "", Config.ConfigFile)
                If guid = "" Then
                    guid = System.Guid.NewGuid().ToString()
                    Utils.INI.WriteINI("Main", "GUID", guid, Config.ConfigFile)
                End If
                Dim package As Native.enumPackageType
                [Enum].TryParse(Utils.INI.GetINI("Main", "PackageType", "", Config.ConfigFile), True, package)
                Native.CommNative.CommAppInfo = GetCommAppInfo(CommProduct.enumProductID.ValneNex)
                With Native.CommNative.CommAppInfo
                    .GUID = guid
                    .OSLanguage = Globalization.CultureInfo.InstalledUICulture.Name
                    .UserName = Environment.UserName
                    .AppType = Config.AppType
                    .PackageType = package
                End With
            End Sub

            ' The language-dependent info, after Config.ParentAppLang changed.
            Public Shared Sub Update()
                Native.CommNative.CommAppInfo.LocalizedName = GetCommAppInfo(Native.CommNative.CommAppInfo.AppID).LocalizedName
            End Sub

            ' A product's id and names; an id the library doesn't name is named by its number.
            Public Shared Function GetCommAppInfo(id As Integer) As Native.ProductInfo
                Dim name = If([Enum].GetName(GetType(CommProduct.enumProductID), id), id.ToString())
                Return New Native.ProductInfo With {.AppID = id, .Name = name, .LocalizedName = Lang.GetComm(name)}
            End Function

            ' A product's home page, download and update URLs on Config's ServerUrl, in the current language.
            Public Shared Function GetCommUrlInfo(id As Integer) As Dictionary(Of String, Object)
                Dim url = String.Format("{0}/{{0}}/{1}?lang={2}", Config.ServerUrl, id, Lang.Code())
                Return New Dictionary(Of String, Object) From {
                    {"HomePageUrl", String.Format(url, "product")}, {"DownloadUrl", String.Format(url, "download")}, {"UpdateUrl", String.Format(url, "update")}}
            End Function
        End Class

        Public Class UrlInfo
            ' This program's URLs.
            Public Shared Function ToDictionary(escaped As Boolean) As Dictionary(Of String, Object)
                Return AppInfo.GetCommUrlInfo(CommProduct.enumProductID.ValneNex)
            End Function
        End Class
    End Class

    Public Class OnlineApp
        ' caller: "arg=" and the Base64 of the JSON {pid, name, channel} of an online launcher.
        Public Shared Function ParseArguments(caller As String) As ArgumentInfo
            Return New ArgumentInfo(caller)
        End Function

        Public Class ArgumentInfo
            Private ReadOnly m_raw As String
            Private ReadOnly m_json As JObject

            Public Sub New(caller As String)
                m_raw = caller
                m_json = Utils.ParseJson(Utils.Base64.Decode(Utils.GetValueFromDictionary(Utils.ParseQueryStringToDictionary(caller), "arg", "")))
            End Sub

            Public Function GetRaw() As String
                Return m_raw
            End Function

            Public ReadOnly Property Channel As String
                Get
                    Return Utils.GetJsonValueFromKey(m_json, "channel", "")
                End Get
            End Property

            ' The launcher's pid runs with the launcher's name.
            Public Function IsValidLauncherProcess() As Boolean
                Dim launcher = Utils.GetProcessByID(Utils.GetJsonValueFromKey(m_json, "pid", 0))
                Return launcher IsNot Nothing AndAlso IO.Path.GetFileName(launcher.MainModule.FileName).Equals(CStr(Utils.GetJsonValueFromKey(m_json, "name", "")), StringComparison.OrdinalIgnoreCase)
            End Function
        End Class
    End Class
End Namespace

Namespace CommUtilities.Native
    Public Enum enumPackageType
        [Default]
        Mobile_BoughtFree
    End Enum

    ' What the library knows of one product.
    Public Class ProductInfo
        Public AppID As Integer
        Public Name, LocalizedName, GUID, OSLanguage, UserName As String
        Public AppType As String = ""
        Public PackageType As enumPackageType
    End Class

    Public Class CommNative
        Public Shared CommAppInfo As New ProductInfo

        Public Class CommWindowInfo
            Public Shared Topmost As Boolean
        End Class

        ' Mono holds nothing here that needs freeing.
        Public Shared Sub Dispose()
        End Sub
    End Class
End Namespace

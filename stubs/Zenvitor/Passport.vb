' Plain stand-ins for the maker's sign-in, purchase and licence services, which are not rebuilt:
' never active, never logged in, never authorized. Their windows are logged and close at once.
Namespace CommUtilities.Native.Passport
    Public Class Passport
        Public Shared ReadOnly Instance As New Passport
        Public Event OnPassportAccountWillExpire(sender As Passport, remainDays As Integer)
        Public Event OnPassportActivatedStatusChanged(sender As Passport, e As EventArgs)
        Public Event OnPassportModalWindowClosed(sender As Passport, e As EventArgs)
        Public Event OnPassportLoginedStatusChanged(sender As Passport, e As EventArgs)
        Public Event OnPassportMessageAvaliable(sender As Passport, newMessageCount As Integer)
        Private m_limited_items As New List(Of String)

        Public ReadOnly Property IsActive As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub InitLimited(items As List(Of String))
            m_limited_items = items
        End Sub

        Public Sub ShowLimitedWindow(topmost As Boolean, owner As Object)
            ShowWindow("trial reminder", String.Join("; ", m_limited_items))
        End Sub

        Public Sub ShowAccountWindow(topmost As Boolean)
            ShowWindow("account", "")
        End Sub

        Public Sub ShowInternalPurchaseWindow(productId As Integer, sku As String, source As String)
            ShowWindow("purchase", String.Join(",", productId, sku, source))
        End Sub

        Private Sub ShowWindow(name As String, detail As String)
            Logger.Comm.i(String.Format("Passport {0} window (Topmost {1}): {2}", name, CommNative.CommWindowInfo.Topmost, detail))
            RaiseEvent OnPassportModalWindowClosed(Me, EventArgs.Empty)
        End Sub

        Public Function ToDictionary() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{"IsActive", IsActive}, {"IsLogined", False}}
        End Function
    End Class
End Namespace

Namespace CommUtilities.Passport
    Public Class Passport
        Public Shared ReadOnly Instance As New Passport

        Public Sub DisplayPassportMessage()
            Logger.Comm.i("Passport messages displayed")
        End Sub

        Public Sub RefreshPassportInfo()
            Logger.Comm.i("Passport info refreshed")
        End Sub
    End Class
End Namespace

Namespace CommUtilities.Native.Unlimited
    Public Class NativeUnlimited
        ' The licence server's stand-in: always refuses.
        Public Shared Function AuthorizeCheck(online As Boolean, args As String) As Boolean
            Logger.Comm.w("Unlimited licence refused: " & args)
            Return False
        End Function
    End Class
End Namespace

Namespace CommUtilities.Unlimited
    Public Class Unlimited
        Public Shared ReadOnly Property Authorized As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace

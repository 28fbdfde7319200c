Namespace My.Resources
    ' The program's icon, embedded as ValneNex.logo.ico (a blank placeholder).
    Friend Module Resources
        Friend ReadOnly Property logo As Icon
            Get
                Return New Icon(GetType(Resources).Assembly.GetManifestResourceStream("ValneNex.logo.ico"))
            End Get
        End Property
    End Module
End Namespace

''' <summary>
''' Exposes two application-setting connection strings as read-only, module-wide properties that
''' read My.Settings on every access.
''' </summary>
Module mdlDeclaration

    Friend ReadOnly Property g_strConnectionStringSMS() As String
        Get
            Return My.Settings.ConnectionStringSMS
        End Get
    End Property

    Friend ReadOnly Property g_strConnectionStringIXRORIO() As String
        Get
            Return My.Settings.ConnectionStringIXRORIO
        End Get
    End Property


End Module

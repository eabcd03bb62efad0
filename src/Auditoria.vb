Namespace SentAuditoria

    ''' <summary>
    ''' Declares no members, so it carries neither state nor behavior.
    ''' </summary>
    Public Class Auditoria
    End Class

End Namespace

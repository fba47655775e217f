' The program's audit part: Cobranzas creates it and calls nothing of it.
Namespace SentAuditoria
    Public Class Auditoria
    End Class
End Namespace

''' <summary>
''' Shared scrivi_log accepts a row's change details and a SQL object, but its body is empty, so
''' calls have no effect.
''' </summary>
Public Class log_line
    Public Shared Sub scrivi_log(data As String, tabella As String, rowguid As Guid, sql As String, rc As String, loggable As Boolean, ogb_log_updates As Boolean, log_file As String, db As SQL)


    End Sub


End Class

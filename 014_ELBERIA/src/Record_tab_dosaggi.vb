''' <summary>
''' Maps one tab_dosaggi row (codice, dose and audit fields) to public fields and persists it by
''' rowguid, written in braces, through the SQL object passed to each call. Insert fills in the
''' inserting user, requires a non-empty and unused codice, adds a key-only row, then calls Update.
''' Update stamps the modification fields and UpdateNet writes all columns. Delete removes the row
''' and logs it to seltaren_cancellazioni. ReadByGuid loads the first matching row through Read and
''' Load_Record.
''' </summary>
Public Class Record_tab_dosaggi
    Inherits SerializableData
    Public rowguid As Guid
    Public codice As String
    Public dose As String
    Public aggiornamento_data As Date
    Public aggiornamento_medico As String
    Public inserimento_data As Date
    Public inserimento_medico As String

    <System.Xml.Serialization.XmlIgnore()> _
    Public rc As String

    Public Sub New()
        rowguid = Guid.NewGuid()
        codice = ""
        dose = ""
        aggiornamento_medico = ""
        ' Both timestamps start at construction time and are kept unless the caller or Update
        ' changes them.
        aggiornamento_data = Now
        inserimento_medico = ""
        inserimento_data = Now
        rc = "NF"
    End Sub

    ''' <summary>
    ''' The inserting user falls back to DB.CodiceFiscaleUtente when empty. Both codice checks run
    ''' before any row is written.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim Dw As DataView = Nothing
        Dim strSQL As String
        ' A trimmed codice of length 0 is refused. Any existing row with the same codice aborts
        ' the insert with the duplicate message.
        If Len(codice.Trim) > 0 Then
            strSQL = "SELECT * FROM tab_dosaggi WHERE codice = " & ValidateData.SQLString(codice)
            rc = DB.getViewLocal(strSQL, "tab_dosaggi", Dw)
            If rc <> "OK" Then
                Return rc
            End If
            If Dw.Count > 0 Then
                Dw.Dispose()
                rc = "Chiave duplicata: il codice dosaggio é già esistente."
                Return rc
            End If
            Dw.Dispose()
        Else
            rc = "Il codice dosaggio non può essere nullo."
            Return rc
        End If
        strSQL = "INSERT tab_dosaggi (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        ' If this Update fails, the row already inserted keeps only its key and insertion fields.
        rc = Update(DB)
        Return rc
    End Function
    ''' <summary>
    ''' Writes the fields as they are, with no user fill-in, no codice checks and no modification
    ''' stamp.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim sql As String
        sql = "INSERT tab_dosaggi (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(sql)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Overwrites aggiornamento_data with now and aggiornamento_medico with the current user before
    ''' writing, whatever values the caller gave them.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB)
        Return rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL) As String
        Dim sql As String
        sql = "UPDATE tab_dosaggi set codice = " & ValidateData.SQLString(codice) & _
        ",dose = " & ValidateData.SQLString(dose) & _
        ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
        ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) & _
        " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(sql)
        Return rc
    End Function

    ''' <summary>
    ''' The stamp is set first so the log row records the deletion time and user. The log is written
    ''' only if the DELETE returns "OK", and its status is what the caller receives.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim sql As String
        sql = "DELETE FROM tab_dosaggi " & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(sql)
        If rc <> "OK" Then
            Return rc
        End If

        sql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico) VALUES(" & ValidateData.SQLString("tab_dosaggi") & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico) & ")"
        rc = DB.execCommand_SQL(sql)

        Return rc
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim sql As String
        sql = "SELECT * FROM tab_dosaggi WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(sql, DB)
        Return rc
    End Function

    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_dosaggi", Dw)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Load_Record(Dw)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Loads only row 0. An empty view gives "NF" and leaves the fields as they were.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then
            rowguid = CType(Dw(0).Item("rowguid"), Guid)
            codice = Dw.getStringValue(0, "codice", True)
            dose = Dw.getStringValue(0, "dose", True)
            aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
            aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico", True)
            inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
            inserimento_medico = Dw.getStringValue(0, "inserimento_medico", True)
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
End Class

''' <summary>
''' Maps one row of tab_prestazioni_extra, keyed by rowguid, onto public fields, and reads, writes
''' and deletes that row with SQL text built by concatenation and ValidateData helpers. Insert and
''' Update check that prestazione is non-blank and not held by another row. They also stamp the user
''' and time, then end in UpdateNet, which writes the editable columns. InsertNet skips those checks
''' and stamps and goes straight to UpdateNet. Insert first creates a bare row with only the key and
''' insertion data, then fills it through Update. Each method returns its status and also stores it
''' in rc: "OK", "NF" or a message.
''' </summary>
Public Class Record_tab_prestazioni_extra
    Inherits SerializableData
    ''' <summary>
    ''' New instances get a fresh key, and Load_Record overwrites it with the stored one. Every
    ''' write, read and delete finds the row by this value wrapped in braces.
    ''' </summary>
    Public rowguid As Guid = Guid.NewGuid
    Public prestazione As String = ""
    Public tipo As String = "EXTRA"
    Public tariffa As Double = 0
    Public aggiornamento_medico As String = ""
    Public aggiornamento_data As DateTime = Now
    Public inserimento_medico As String = ""
    Public inserimento_data As DateTime = Now
    ''' <summary>
    ''' Holds the status of the last call. XmlIgnore keeps it out of serialized data, and it stays
    ''' "NF" until something is read or written.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public rc As String = "NF"
    ''' <summary>
    ''' inserimento_medico falls back to DB.CodiceFiscaleUtente only when it is empty, so a value
    ''' already set is kept.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        Dim objDw As DataView = Nothing
        If Len(prestazione.Trim) > 0 Then
            ' Single quotes are doubled so the value stays inside the literal, e.g. l'esame is
            ' searched as l''esame.
            strSQL = "SELECT * FROM tab_prestazioni_extra WHERE prestazione = '" & prestazione.Replace("'", "''") & "'"
            rc = DB.getViewLocal(strSQL, "tab_prestazioni_extra", objDw)
            If rc <> "OK" Then
                Return rc
            End If
            ' Any match at all counts as a duplicate, because a new rowguid cannot be in the table
            ' yet.
            If objDw.Count > 0 Then
                objDw.Dispose()
                rc = "Chiave duplicata: la prestazione é già esistente."
                Return (rc)
            End If
            objDw.Dispose()
        Else
            rc = "La prestazione non può essere nulla."
            Return (rc)
        End If
        ' The braces make the key text read '{xxxxxxxx-...}', the same form that UpdateNet, Delete
        ' and ReadByGuid use, so all four must stay in step.
        strSQL = "INSERT tab_prestazioni_extra " & _
                 "(rowguid,inserimento_data,inserimento_medico) " & _
                 "VALUES('" & _
                 "{" & rowguid.ToString & "}" & "'," & _
                 ValidateData.SQLDateTime(inserimento_data) & "," & _
                 ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return (rc)
        Else
            ' Update is called rather than UpdateNet, so the duplicate check runs again and the
            ' update stamp is set before the columns are written.
            rc = Update(DB)
            Return (rc)
        End If

    End Function
    ''' <summary>
    ''' No blank or duplicate check and no default for inserimento_medico. It continues with
    ''' UpdateNet, so aggiornamento_data and aggiornamento_medico are written exactly as the fields
    ''' hold them.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "INSERT tab_prestazioni_extra " & _
                 "(rowguid,inserimento_data,inserimento_medico) " & _
                 "VALUES('" & _
                 "{" & rowguid.ToString & "}" & "'," & _
                 ValidateData.SQLDateTime(inserimento_data) & "," & _
                 ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return (rc)
        Else
            rc = UpdateNet(DB)
            Return (rc)
        End If

    End Function
    ''' <summary>
    ''' Repeats the blank check and lets through only rows whose key equals this rowguid. Example:
    ''' saving a record under its unchanged prestazione finds just its own row and passes. Renaming
    ''' it to a prestazione another row holds finds that row's different key and fails.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        Dim strSQL As String
        Dim objDw As DataView = Nothing
        Dim i As Integer
        If Len(prestazione.Trim) > 0 Then
            strSQL = "SELECT * FROM tab_prestazioni_extra WHERE prestazione = '" & prestazione.Replace("'", "''") & "'"
            rc = DB.getViewLocal(strSQL, "tab_prestazioni_extra", objDw)

            If rc <> "OK" Then
                Return rc
            End If
            For i = 0 To objDw.Count - 1
                ' Item(0) is the first column returned by SELECT *, and the comparison relies on
                ' that column holding the row's Guid key.
                If rowguid.Equals(objDw(i).Item(0)) = False Then
                    objDw.Dispose()
                    rc = "Chiave duplicata: la prestazione é già esistente."
                    Return rc
                End If
            Next
            objDw.Dispose()
        Else
            rc = "La prestazione non può essere nulla."
            Return (rc)
        End If
        ' The stamp is set only after the checks pass, so a rejected update leaves these fields
        ' unchanged.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB)
        Return rc

    End Function
    ''' <summary>
    ''' Writes prestazione, tipo, tariffa and the update stamp for the row with this rowguid. The
    ''' inserimento columns are not part of it, so they keep what the first insert wrote. The status
    ''' is execCommand_SQL's as is.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String

        Dim strSQL As String

        strSQL = "UPDATE tab_prestazioni_extra" & _
            " set prestazione = " & ValidateData.SQLString(prestazione) & _
            ",tipo = " & ValidateData.SQLString(tipo) & _
            ",tariffa = " & ValidateData.SQLDouble(tariffa) & _
            ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
            ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) & _
            " WHERE rowguid = '" & "{" & rowguid.ToString & "}'"

        rc = DB.execCommand_SQL(strSQL)

        Return rc
    End Function
    ''' <summary>
    ''' Stamps the current user and time, then deletes by rowguid. The deletion is logged only when
    ''' that delete succeeds.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        strSQL = "DELETE FROM tab_prestazioni_extra " & _
            " WHERE rowguid = '" & "{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            ' The log row takes the table name, key, stamp time and user. If this insert fails,
            ' the row is already gone and rc carries the log's error.
            strSQL = "INSERT seltaren_cancellazioni" & _
               " (tabella,rowguid_cancellato,inserimento_data,inserimento_medico)" & _
               " VALUES(" & ValidateData.SQLString("tab_prestazioni_extra") & "," & _
               ValidateData.SQLGuid(rowguid) & "," & _
               ValidateData.SQLDateTime(aggiornamento_data) & "," & _
               ValidateData.SQLString(aggiornamento_medico) & ")"
            rc = DB.execCommand_SQL(strSQL)
            Return rc
        End If

    End Function
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "SELECT * FROM tab_prestazioni_extra WHERE rowguid = '" & "{" & _rowguid.ToString & "}'"
        ' Passes back Read's status unchanged: "OK", "NF" or the query's error.
        rc = Read(strSQL, DB)
        If rc <> "OK" Then
            Return rc
        Else
            Return (rc)
        End If
    End Function
    ''' <summary>
    ''' Runs the given query and loads the result through Load_Record. An empty result gives "NF"
    ''' and leaves every field as it was.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim objDw As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_prestazioni_extra", objDw)
        If rc <> "OK" Then
            Return rc
        End If
        If objDw.Count > 0 Then
            rc = Load_Record(objDw)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Copies row 0 only and ignores any further rows. rowguid is taken straight from the column
    ''' value, so that column must hold a Guid.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then
            rowguid = Dw(0).Item("rowguid")
            prestazione = Dw.getStringValue(0, "prestazione", True)
            tipo = Dw.getStringValue(0, "tipo", True)
            tariffa = Dw.getDoubleValue(0, "tariffa")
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

''' <summary>
''' Maps one row of tab_nosologie onto public fields and moves it to and from the database as SQL
''' text run through the SQL object passed in. Every method returns its outcome as a string that is
''' also kept in rc: "OK" on success, "NF" when no row is found, and the error text otherwise.
''' Insert checks the codice, writes a skeleton row keyed by rowguid, and then lets Update fill in
''' the remaining columns. InsertNet and UpdateNet do the same writes without the checks and without
''' restamping. Reads go through Read into Load_Record, and Delete removes the row and then logs it
''' in seltaren_cancellazioni.
''' </summary>
Public Class Record_tab_nosologie : Inherits SerializableData
    ''' <summary>
    ''' Each new instance gets a fresh key, so it matches a stored row only after Insert writes it
    ''' or Load_Record replaces it; an Update on an unloaded object matches no row.
    ''' </summary>
    Public rowguid As Guid = System.Guid.NewGuid()
    Public nome As String = ""
    Public codice As String = ""
    ''' <summary>
    ''' Both stamps default to the construction time until Load_Record or Update overwrites them.
    ''' </summary>
    Public aggiornamento_data As DateTime = Now
    Public aggiornamento_medico As String = ""
    Public inserimento_data As DateTime = Now
    Public inserimento_medico As String = ""

    ''' <summary>
    ''' Excluded from XML serialization, so the status of the last call never travels with the data;
    ''' it reads "NF" until some method runs.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public rc As String = "NF"

    Public Function Insert(ByRef DB As SQL) As String
        ' An author already set by the caller is kept; only an empty one falls back to
        ' DB.CodiceFiscaleUtente.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim DW As DataView = Nothing
        Dim strSQL As String
        ' Trimming makes a codice of only spaces count as empty, so it is rejected below with a
        ' message instead of being inserted.
        If Len(codice.Trim) > 0 Then
            ' The duplicate lookup uses the codice as given, without trimming; any matching row
            ' stops the insert before anything is written.
            strSQL = "SELECT * FROM tab_nosologie WHERE codice = " & SQLString(codice)
            rc = DB.getViewLocal(strSQL, "tab_nosologie", DW)
            If rc <> "OK" Then Return rc
            If DW.Count > 0 Then
                DW.Dispose()
                rc = "Chiave duplicata: il codice nosologico é già esistente."
                Return rc
            End If
            DW.Dispose()
        Else
            rc = "Il codice nosologico non può essere nullo."
            Return rc
        End If
        ' Only the key and the insertion stamp go in here; nome, codice and the update stamp
        ' arrive with the UPDATE that Update issues next, so if that step fails the row keeps only
        ' these columns.
        strSQL = "INSERT tab_nosologie (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
            "'{" & rowguid.ToString & "}'," & _
          SQLDateTime(inserimento_data) & "," & _
          SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then Return rc
        rc = Update(DB)
        Return rc
    End Function
    '***************************************************************
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String

        ' Unlike Insert, there is no codice check and no author fallback, and UpdateNet writes the
        ' aggiornamento values the object already holds instead of the current time and user.
        strSQL = "INSERT tab_nosologie (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
            "'{" & rowguid.ToString & "}'," & _
          SQLDateTime(inserimento_data) & "," & _
          SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB)
        Return rc
    End Function
    '***************************************************************
    Public Function Update(ByRef DB As SQL) As String
        ' The stamps set here are what UpdateNet writes; calling UpdateNet directly keeps whatever
        ' stamps the object carries.
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB)
        Return rc
    End Function
    '********************************************************************
    Public Function UpdateNet(ByRef DB As SQL) As String

        Dim strSQL As String

        ' The inserimento columns never appear here, so the insertion stamp comes from the INSERT
        ' alone; the row is matched by the Guid's hyphenated text wrapped in braces.
        strSQL = "UPDATE tab_nosologie set" & _
            " nome = " & SQLString(nome) & _
            ",codice = " & SQLString(codice) & _
            ",aggiornamento_data = " & SQLDateTime(aggiornamento_data) & _
            ",aggiornamento_medico = " & SQLString(aggiornamento_medico) & _
           " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function
    '**********************************************************************
    Public Function Delete(ByRef DB As SQL) As String
        ' The deletion time and user are kept in the aggiornamento fields and reused for the log
        ' row below.
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "DELETE FROM tab_nosologie " & _
          " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(strSQL)
        ' The log row is written only after a successful delete; if the log insert fails, the row
        ' is already gone and rc holds the log error.
        If rc <> "OK" Then Return rc
        strSQL = "INSERT seltaren_cancellazioni " & _
            "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico) VALUES(" & _
        SQLString("tab_nosologie") & "," & _
        SQLGuid(rowguid) & "," & _
        SQLDateTime(aggiornamento_data) & "," & _
        SQLString(aggiornamento_medico) & ")"
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function
    '**********************************************************************
    Public Function ReadByGuid(_rowguid As Guid, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM tab_nosologie" & _
           " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    '**********************************************************************
    Public Function ReadByCodice(codice As String, ByRef DB As SQL) As String
        ' The parameter shadows the codice field, so the argument drives the lookup; the field
        ' changes only if a row is found and loaded.
        Dim strSQL As String = "SELECT * FROM tab_nosologie" & _
           " WHERE codice = " & SQLString(codice)
        rc = Read(strSQL, DB)
        Return rc
    End Function
    '****************************************************************************
    Private Function Read(strSQL As String, ByRef DB As SQL) As String
        Dim DW As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_nosologie", DW)
        If rc <> "OK" Then Return rc
        ' An empty result is reported as "NF" and leaves every field unchanged.
        If DW.Count > 0 Then
            rc = Load_Record(DW)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    '********************************************************************
    Public Function Load_Record(Dw As myDataView) As String
        ' Only row 0 is copied; when several rows match, the first one returned wins.
        If Dw.Count > 0 Then

            ' A DBNull or non-Guid value in rowguid makes this cast throw rather than return a
            ' status.
            Me.rowguid = CType(Dw(0)("rowguid"), System.Guid)
            Me.nome = Dw.getStringValue(0, "nome")
            Me.codice = Dw.getStringValue(0, "codice")
            Me.aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
            Me.aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico")
            Me.inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
            Me.inserimento_medico = Dw.getStringValue(0, "inserimento_medico")
            Me.rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc
    End Function
    '*********************************************************************
End Class

' Represents one row of seltaren_ricoveri_drg and persists it by building SQL text and running it
' through DB.ExecCommand, which reports "OK" or an error string; reads report "OK" or "NF". Insert
' and InsertNet first write a stub row holding only rowguid and the insertion fields, then fill
' every other column through UpdateNet. When DB.Archivio_Rete is non-empty, codice_drg and
' descrizione are encoded by code() just before the UPDATE runs and decoded again afterwards, and
' Load_Record decodes them after reading, so callers work with plain text. The rc property holds
' the result of the most recent operation.
Imports System.Xml
Imports System.Runtime.Serialization.Formatters.Binary
Public Class Record_Ricoveri_Drg
    Inherits SerializableData
    Implements INetRecord
    Implements IClinicalRecord
    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property codice As Guid Implements IClinicalRecord.codice
    Public Property id As Guid
    Public Property codice_drg As String
    Public Property descrizione As String
    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
    ''' <summary>
    ''' Per-instance helper behind code() and decode(); both calls pass False as the second
    ''' argument.
    ''' </summary>
    Dim mySec As New Security
    ''' <summary>
    ''' Overwrites codice_drg and descrizione with their encoded form, so it must be followed by
    ''' decode() before the values are used again, as UpdateNet does.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        codice_drg = mySec.code(codice_drg, False)
        descrizione = mySec.code(descrizione, False)
    End Sub
    Public Sub decode() Implements INetRecord.decode
        codice_drg = mySec.decode(codice_drg, False)
        descrizione = mySec.decode(descrizione, False)
    End Sub
    ''' <summary>
    ''' Each new record gets a fresh rowguid and empty parent keys, and rc starts as "NF" until a
    ''' load or write succeeds.
    ''' </summary>
    Public Sub New()
        rowguid = Guid.NewGuid()
        codice = Guid.Empty
        id = Guid.Empty
        codice_drg = ""
        descrizione = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub
    ''' <summary>
    ''' Backing field for the private INetRecord.TableName implementation, taken from the public
    ''' constant.
    ''' </summary>
    Private _myTableName As String = TableName
    Public Const TableName As String = "seltaren_ricoveri_drg"
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    ''' <summary>
    ''' Two-step insert: the INSERT must return "OK" before Update stamps the update fields and
    ''' writes the remaining columns. The log line records the INSERT text together with the result
    ''' of the Update, so a failed update is still logged against the insert.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' The current user is used only when no inserting user was set, so a value supplied by the
        ' caller is kept.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        strSQL = "INSERT seltaren_ricoveri_drg (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Update(DB, loggable)
            log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Same two steps as Insert, but it calls UpdateNet directly, so inserimento_medico and both
    ''' aggiornamento fields keep the values already on the record instead of the current user and
    ''' time.
    ''' </summary>
    Public Overloads Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String
        strSQL = "INSERT seltaren_ricoveri_drg (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = UpdateNet(DB, False, loggable)
            log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Builds the full INSERT statement without executing it, ending with ";" and a line break so
    ''' several records can be concatenated into one script. It leaves out ultima_sincronizzazione
    ''' and does not call code(), so the text fields go in as currently held.
    ''' </summary>
    Public Function InsertNetImport() As String
        Dim strSQL As String = ""
        strSQL = "INSERT seltaren_ricoveri_drg (rowguid,codice,id,codice_drg,descrizione,inserimento_data,inserimento_medico,aggiornamento_data,aggiornamento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLGuid(codice) & "," & ValidateData.SQLGuid(id) & "," & ValidateData.SQLString(codice_drg, 0, True) & "," & ValidateData.SQLString(descrizione, 0, True) & "," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) & ") ;" & vbCrLf
        Return strSQL
    End Function
    ''' <summary>
    ''' Marks the record as changed now by the current user, then writes every column through
    ''' UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' Rewrites every column of the row matched by rowguid and always blanks token_postazione. With
    ''' a network archive it also sets ultima_sincronizzazione to the current time and encodes the
    ''' two text fields for the statement.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim strAPP As String = ""
        If DB.Archivio_Rete <> "" Then
            ' Encrypts codice_drg and descrizione in place so the SQL below stores the encoded
            ' text. The decode() after ExecCommand puts plaintext back. The return_script branch
            ' decodes before returning the script.
            code()
            strAPP = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim strSQL As String
        strSQL = "UPDATE seltaren_ricoveri_drg set codice = " & ValidateData.SQLGuid(codice) & ",id = " & ValidateData.SQLGuid(id) & ",codice_drg = " & ValidateData.SQLString(codice_drg, 0, True) & ",descrizione = " & ValidateData.SQLString(descrizione, 0, True) & ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & ",token_postazione = ''" & strAPP & " WHERE rowguid = '{" & rowguid.ToString & "}'"

        ' In script mode nothing is executed or logged; the statement is returned with a trailing
        ' ";" after the fields are decoded back.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        Else
            ' Decoding right after execution restores plain text on the object whether or not the
            ' UPDATE succeeded.
            rc = DB.ExecCommand(strSQL)
            If DB.Archivio_Rete <> "" Then decode()
            log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' INetRecord entry point; it forwards with logging on, and the deletion type defaults to
    ''' "AUT".
    ''' </summary>
    Public Overloads Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' The update time and user are stamped before the DELETE so the seltaren_cancellazioni row
    ''' carries them. The DELETE is logged whatever its result.
    ''' </summary>
    Public Overloads Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        strSQL = "DELETE FROM seltaren_ricoveri_drg " & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        Else
            ' Records the deletion in seltaren_cancellazioni only after the DELETE returned "OK". The
            ' caller receives this second statement's result.
            strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName, 0, True) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
            rc = DB.ExecCommand(strSQL)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Deletes every row whose ID equals the parent's rowguid, loading each one into a new record
    ''' and calling its Delete so each deletion is also recorded in seltaren_cancellazioni. It stops
    ''' at the first load or delete failure and returns a message that includes the failing rowguid.
    ''' Rows deleted before the failure stay deleted. It returns "OK" when there were no matching
    ''' rows.
    ''' </summary>
    Public Shared Function DeleteByParent(ByRef DB As SQL, ByVal parent_record As Record_Ricoveri, Optional ByVal tipo_canc As String = "AUT", Optional ByVal loggable As Boolean = True) As String
        LogApplicativo.Info(String.Format("Inzio cancellazione dei subrecord seltaren_ricoveri_drg legati al record seltaren_ricoveri con rowguid = {0}", parent_record.rowguid.ToString))
        Dim DV As New myDataView
        Dim rcLocal As String = DB.getView(DV, String.Format("SELECT * FROM seltaren_ricoveri_drg WHERE ID = '{0}'", parent_record.rowguid.ToString), TableName)
        If rcLocal = "OK" Then
            If DV.Count > 0 Then
                For i As Integer = 0 To DV.Count - 1
                    Dim seltaren_ricoveri_drg As New Record_Ricoveri_Drg
                    rcLocal = seltaren_ricoveri_drg.Load_Record(DV, DB, i)
                    If rcLocal <> "OK" Then
                        LogApplicativo.Error(String.Format("Errore durante la lettura del subrecord seltaren_ricoveri_drg con rowguid = {0}", DV.getGuidValue(i, "rowguid").ToString) & vbCrLf & rcLocal)
                        Return String.Format("Errore durante la lettura del subrecord seltaren_ricoveri_drg con rowguid = {0}", DV.getGuidValue(i, "rowguid").ToString) & vbCrLf & rcLocal
                    End If
                    rcLocal = seltaren_ricoveri_drg.Delete(DB, tipo_canc, loggable)
                    If rcLocal <> "OK" Then
                        LogApplicativo.Error(String.Format("Errore durante la cancellazione del subrecord seltaren_ricoveri_drg con rowguid = {0}", DV.getGuidValue(i, "rowguid").ToString) & vbCrLf & rcLocal)
                        Return String.Format("Errore durante la cancellazione del subrecord seltaren_ricoveri_drg con rowguid = {0}", DV.getGuidValue(i, "rowguid").ToString) & vbCrLf & rcLocal
                    End If
                    LogApplicativo.Info(String.Format("Cancellato il subrecord seltaren_ricoveri_drg con rowguid = {0}", DV.getGuidValue(i, "rowguid").ToString))
                Next
            Else
                LogApplicativo.Info("Non esistono subrecord seltaren_ricoveri_drg da cancellare")
            End If
        Else
            ' A failing list query is returned to the caller without an error entry in
            ' LogApplicativo.
            Return "Impossibile caricare l'elenco dei subrecord della tabella seltaren_ricoveri_drg" & vbCrLf & rcLocal
        End If
        LogApplicativo.Info("Fine cancellazione dei subrecord seltaren_ricoveri_drg")
        Return "OK"
    End Function
    ''' <summary>
    ''' Loads the row with the given rowguid into this instance. It returns "NF" when no row
    ''' matches, and the fields then keep their previous values.
    ''' </summary>
    Public Overloads Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_ricoveri_drg WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Looks up by parent keys plus DRG code. Quotes in drg are doubled so that, for example, A'B
    ''' becomes 'A''B' in the SQL. Only the first row is loaded if several match.
    ''' </summary>
    Public Overloads Function ReadByDrg(ByVal _codice As Guid, ByVal _id As Guid, ByVal drg As String, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_ricoveri_drg WHERE codice = '{" & _codice.ToString & "}' AND id = '{" & _id.ToString & "}' AND codice_drg = '" & Replace(drg, "'", "''") & "'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Shared path for the lookups: a query error is returned unchanged, an empty result gives
    ''' "NF", otherwise row 0 is loaded.
    ''' </summary>
    Private Overloads Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim DW As myDataView = Nothing
        rc = DB.getView(DW, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        Else
            If DW.Count > 0 Then
                rc = Load_Record(DW, DB, 0)
            Else
                rc = "NF"
            End If
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Copies row riga of the view into the properties. codice and id keep their current values
    ''' when the column is NULL, so a new instance would keep Guid.Empty. The decode at the end
    ''' mirrors the encoding done in UpdateNet. An empty view gives "NF" and changes nothing.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = CType(Dw(riga).Item("rowguid"), Guid)
            If Not IsDBNull(Dw(riga).Item("codice")) Then codice = CType(Dw(riga).Item("codice"), Guid)
            If Not IsDBNull(Dw(riga).Item("id")) Then id = CType(Dw(riga).Item("id"), Guid)
            codice_drg = Dw.getStringValue(riga, "codice_drg", True)
            descrizione = Dw.getStringValue(riga, "descrizione", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Excluded from XML serialization; it holds the status of the last call made on this instance.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Shallow copy: the clone gets the same field values and shares the same mySec instance as the
    ''' original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone, IClinicalRecord.clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' INetRecord form with logging on; the user and time fields are written as they are.
    ''' </summary>
    Public Overloads Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' INetRecord form: it executes the UPDATE with logging on rather than returning a script.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function

End Class

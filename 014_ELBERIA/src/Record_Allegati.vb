' Maps one row of the seltaren_allegati table to an object and back: the constructor sets
' defaults, Read and Load_Record fill the properties from a query's first row, and Insert, Update
' and Delete write changes through the SQL helper, logging each statement via log_line. Writes
' happen in two steps, a minimal INSERT of the key and insertion stamp followed by UpdateNet for
' every other column. When DB.Archivio_Rete is not empty, three text fields go through mySec.code
' before writing and back through decode afterwards, so callers keep readable values. Deleting
' also records the row in seltaren_cancellazioni and clears report references in other tables once
' no attachment with that codice_referto is left.
Imports System.IO

Public Class Record_Allegati
    Inherits SerializableData
    Implements INetRecord, IClinicalRecord
#Region "Const_and_Var"
    ''' <summary>
    ''' Used both in log entries and as the tabella value of the deletion record, so it must match
    ''' the table named in the SQL strings below.
    ''' </summary>
    Public Const TableName As String = "seltaren_allegati"

    ' esterni
    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property codice As Guid Implements IClinicalRecord.codice
    Public Property tipo As String
    Public Property oggetto As String
    Public Property path_name As String
    Public Property original_path_name As String
    Public Property codice_referto As String
    Public Property id_documento As String
    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione

    'interni
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    Private mySec As New Security


#End Region

#Region "Validate_DataStructure"

    ''' <summary>
    ''' Last status string from a database call ("OK" on success); kept out of XML serialization
    ''' because it is run-time state, not row data.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc
#End Region
    ''' <summary>
    ''' Rewrites the three values in place, so the object holds coded text until decode runs; only
    ''' UpdateNet calls this, and it calls decode again on every path that ends normally.
    ''' </summary>
    Public Sub code() Implements INetRecord.code

        oggetto = mySec.code(oggetto, False)
        original_path_name = mySec.code(original_path_name, False)
        path_name = mySec.code(path_name, False)

    End Sub
    Public Sub decode() Implements INetRecord.decode

        oggetto = mySec.decode(oggetto, False)
        original_path_name = mySec.decode(original_path_name, False)
        path_name = mySec.decode(path_name, False)

    End Sub
    ''' <summary>
    ''' Each new instance gets a fresh rowguid, so a record built here and then passed to Insert
    ''' becomes a new row; rc starts as "NF" until a read or write sets it.
    ''' </summary>
    Public Sub New()

        rowguid = Guid.NewGuid
        codice = Guid.Empty
        tipo = ""
        oggetto = ""
        path_name = ""
        original_path_name = ""
        codice_referto = ""
        id_documento = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = CDate("01/01/1800")

        rc = "NF"

    End Sub
    ''' <summary>
    ''' Fills inserimento_medico from the current user only when it is empty, then inserts just the
    ''' key and insertion stamp and lets Update write the other columns. If the INSERT fails its
    ''' status is returned at once and nothing is logged or updated.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True)

        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim strSQL As String

        strSQL = "INSERT seltaren_allegati (" &
           "rowguid,inserimento_data,inserimento_medico" &
           ") VALUES(" &
           "'{" & rowguid.ToString & "}'" & "," &
           ValidateData.SQLDateTime(inserimento_data) & "," &
           ValidateData.SQLString(inserimento_medico, 0, True) &
           ")"

        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)

        rc = Me.Update(DB, loggable)
        Return rc

    End Function
    ''' <summary>
    ''' Same two-step insert as Insert, but it keeps inserimento_medico as given and calls UpdateNet
    ''' directly, so the aggiornamento values already on the object are written unchanged instead of
    ''' being restamped.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True)
        Dim strSQL As String
        strSQL = "INSERT seltaren_allegati (" &
           "rowguid,inserimento_data,inserimento_medico" &
           ") VALUES(" &
           "'{" & rowguid.ToString & "}'" & "," &
           ValidateData.SQLDateTime(inserimento_data) & "," &
           ValidateData.SQLString(inserimento_medico, 0, True) &
           ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        rc = Me.UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' Stamps the update time and current user before writing; UpdateNet alone writes the stamps
    ''' the object already carries.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String


        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = Me.UpdateNet(DB, False, loggable)
        Return rc

    End Function
    ''' <summary>
    ''' Writes every column except rowguid and always resets token_postazione to an empty string.
    ''' With a network archive it codes the fields first and adds ultima_sincronizzazione = now.
    ''' With return_script the statement, ending in ";", is returned without being run or logged.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim strSEt As String = ""
        If DB.Archivio_Rete <> "" Then
            code()
            strSEt = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim strSQL As String
        strSQL = "UPDATE seltaren_allegati set " &
            "codice = " & ValidateData.SQLGuid(codice) & "," &
            "tipo = " & ValidateData.SQLString(tipo, 0, True) & "," &
            "oggetto = " & ValidateData.SQLString(oggetto, 0, True) & "," &
            "path_name = " & ValidateData.SQLString(path_name, 0, True) & "," &
            "codice_referto = " & ValidateData.SQLString(codice_referto, 0, True) & "," &
            "id_documento = " & ValidateData.SQLString(id_documento, 0, True) & "," &
            "original_path_name = " & ValidateData.SQLString(original_path_name, 0, True) & "," &
            "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," &
            "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," &
            "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," &
            "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," &
            "token_postazione = ''" & strSEt &
            " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' decode must run here too, otherwise the caller would be left holding coded values after
        ' asking only for the script.
        If return_script Then
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            Return strSQL & ";"
        End If
        rc = DB.ExecCommand(strSQL)
        ' Undoes code() whatever the outcome of ExecCommand, so the in-memory object is readable
        ' again before it is logged or reused.
        If DB.Archivio_Rete <> "" Then
            decode()
        End If
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Interface overload: logs the delete, leaves the file on disk and defaults the deletion type
    ''' to "AUT".
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        Return Delete(DB, tipo_canc, True, False)
    End Function
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String

        Return Delete(DB, tipo_canc, loggable, False)
    End Function
    ''' <summary>
    ''' Deletes the row, then records it in seltaren_cancellazioni with the table name, rowguid,
    ''' time, user and tipo_canc. If the DELETE fails its status is returned before the deletion
    ''' record is written; the DELETE itself is logged either way.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True, Optional ByVal del_file As Boolean = False) As String

        Dim strSQL As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        strSQL = "DELETE FROM seltaren_allegati " &
         " WHERE rowguid = '{" & rowguid.ToString & "}'"

        rc = DB.ExecCommand(strSQL)

        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)

        If rc <> "OK" Then
            Return rc
        End If
        strSQL = "INSERT seltaren_cancellazioni " &
                "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" &
                ValidateData.SQLString(TableName, 0, True) & "," &
                ValidateData.SQLGuid(rowguid) & "," &
                ValidateData.SQLDateTime(aggiornamento_data) & "," &
                ValidateData.SQLString(aggiornamento_medico, 0, True) & "," &
                ValidateData.SQLString(tipo_canc, 0, True) &
                    ")"
        rc = DB.ExecCommand(strSQL)
        ' Runs after the row is gone, so the lookup no longer counts this attachment; the
        ' references are cleared only when it was the last one for codice_referto. Its status is
        ' not part of the returned value, which is the status of the deletion-record insert.
        rimuoviRiferimentiAlReferto(codice_referto, DB)
        If del_file Then
            ' path_name holds the localized path set by Load_Record when the record was read,
            ' which is the file removed here.
            File.Delete(path_name)
        End If
        Return rc

    End Function
#Region "Read"
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid

        Dim strSQL As String = "SELECT * FROM seltaren_allegati WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Me.Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Single quotes in both values are doubled before being placed in the WHERE clause, e.g. O'K
    ''' becomes O''K.
    ''' </summary>
    Public Function ReadByCodiceRefertoIDdocumento(ByVal codice_referto As String, ByVal IDdocumento As String, ByRef DB As SQL) As String

        Dim strSQL As String = "SELECT * FROM seltaren_allegati WHERE codice_referto = '" &
            Replace(codice_referto, "'", "''") & "' and id_documento = '" & Replace(IDdocumento, "'", "''") & "'"
        rc = Me.Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Prefix match on oggetto: for numero "12" the pattern starts with "Notifica n. 12 del "
    ''' followed by the date as yyyy-MM-dd and then any text. Only rows of the given codice are
    ''' searched, and the first one returned is loaded.
    ''' </summary>
    Public Function ReadByNumeroNotificaSole(ByVal numero_Notifica As String, ByVal data_Notifica As Date, ByVal guid_paziente As Guid, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_allegati WHERE codice = " &
            ValidateData.SQLGuid(guid_paziente) & " and oggetto like 'Notifica n. " & Replace(numero_Notifica, "'", "''") & " del " & data_Notifica.ToString("yyyy-MM-dd") & "%'"
        rc = Me.Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Reads only the rowguids first, then loads each record through ReadByGuid. Any failure
    ''' returns an empty list with status holding that error; no match returns an empty list with
    ''' status "OK", so callers must check status to tell the two cases apart.
    ''' </summary>
    Public Shared Function ReadByCodiceReferto(ByVal codice_referto As String, ByRef DB As SQL, ByRef status As String) As List(Of Record_Allegati)

        Dim strSQL As String = "SELECT rowguid FROM seltaren_allegati WHERE codice_referto = '" & Replace(codice_referto, "'", "''") & "'"
        Dim dt As New DataTable
        status = DB.GetDataTable(dt, strSQL)
        Dim output As New List(Of Record_Allegati)
        If status <> "OK" Then
            Return New List(Of Record_Allegati)
        End If
        For Each dr As DataRow In dt.Rows
            Dim _record As New Record_Allegati
            status = _record.ReadByGuid(dr("rowguid"), DB)
            If status <> "OK" Then
                Return New List(Of Record_Allegati)
            End If
            output.Add(_record)
        Next
        status = "OK"
        Return output

    End Function
    ''' <summary>
    ''' Loads the first row of this codice with tipo 'PaS'; rc is "NF" when there is none.
    ''' </summary>
    Public Function ReadPasRecord(ByVal codice_paziente As Guid, ByRef DB As SQL) As String

        Dim strSQL As String = "SELECT * FROM seltaren_allegati WHERE codice = '" & codice_paziente.ToString & "' and tipo = 'PaS'"
        rc = Me.Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Shared by every ReadBy method: only the first row of the result is loaded, even when the
    ''' query matches several.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Me.Load_Record(Dw, DB, 0)

        Else
            rc = "NF"

        End If
        Return rc
    End Function

    ''' <summary>
    ''' codice keeps its previous value (Guid.Empty on a new object) when the column is null.
    ''' Decoding happens before localizeFileName, so the path is localized from its readable form.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As ELBERIA.myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            rowguid = Dw(riga).Item("rowguid")
            If Not IsDBNull(Dw(riga).Item("codice")) Then
                codice = Dw(riga).Item("codice")
            End If
            tipo = Dw.getStringValue(riga, "tipo", True)
            oggetto = Dw.getStringValue(riga, "oggetto", True)
            path_name = Dw.getStringValue(riga, "path_name", True)
            codice_referto = Dw.getStringValue(riga, "codice_referto", True)
            id_documento = Dw.getStringValue(riga, "id_documento", True)
            original_path_name = Dw.getStringValue(riga, "original_path_name", True)
            tipo = Dw.getStringValue(riga, "tipo", True)

            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)

            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            path_name = Allegati.localizeFileName(path_name)
            rc = "OK"
        Else
            rc = "NF"

        End If
        Return rc

    End Function
#End Region

#Region "clinical_data_exchange"

    ''' <summary>
    ''' Clears codice_referto_sole and sets pdf_sole to 'N' in seltaren_esami_esiti and then in
    ''' seltaren_ricoveri, but only when no attachment still uses codice_referto; otherwise the
    ''' message on the else branch is returned and nothing changes.
    ''' </summary>
    Public Shared Function rimuoviRiferimentiAlReferto(ByVal codice_referto As String, ByRef DB As SQL) As String
        Dim status As String = ""
        Dim list_allegati As List(Of Record_Allegati) = ReadByCodiceReferto(codice_referto, DB, status)
        If status <> "OK" Then
            Return status
        End If
        If list_allegati.Count = 0 Then
            Dim strsql As String = "UPDATE seltaren_esami_esiti SET codice_referto_sole = '', pdf_sole = 'N', aggiornamento_data = getdate(), aggiornamento_medico = " & ValidateData.SQLString(GB.UtenteAttivo.codice_fiscale, 0, True) & " WHERE codice_referto_sole = " & ValidateData.SQLString(codice_referto, 0, True)
            status = DB.ExecCommand(strsql)
            ' Stops at the first failing update, so a failure here leaves seltaren_ricoveri
            ' untouched and raises no event.
            If status <> "OK" Then
                Return status
            End If
            strsql = "UPDATE seltaren_ricoveri SET codice_referto_sole = '', pdf_sole = 'N', aggiornamento_data = getdate(), aggiornamento_medico = " & ValidateData.SQLString(GB.UtenteAttivo.codice_fiscale, 0, True) & " WHERE codice_referto_sole = " & ValidateData.SQLString(codice_referto, 0, True)
            status = DB.ExecCommand(strsql)
            If status <> "OK" Then
                Return status
            End If
            GlobalEvents.raise_allegatoRiferimentoRimosso()
            Return "OK"
        Else
            Return "Impossibile rimuovere i riferimenti ad un referto ancora esistente"
        End If
    End Function

    ''' <summary>
    ''' MemberwiseClone copies fields one by one, so the copy shares the same mySec instance; both
    ''' interface clone methods route through here.
    ''' </summary>
    Public Function clone() As Object
        Return MemberwiseClone()
    End Function
    Private Function IClinicalRecord_clone() As Object Implements IClinicalRecord.clone
        Return Me.clone
    End Function

    Private Function INetRecord_clone() As Object Implements INetRecord.clone
        Return Me.clone
    End Function
    ''' <summary>
    ''' Interface entry points that supply the default arguments: logging on, and the statement
    ''' executed rather than returned as a script.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
#End Region
End Class

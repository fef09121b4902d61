' Reads and writes named setting values in the seltaren_settings table, either global or tied to a
' patient guid. The static helpers readValueByTipo and setValueByTipo are the usual entry points.
' They fill an instance through ReadByTipo, Read and Load_Record, then choose Insert or Update
' from the rc that results. Insert writes only the key columns and then hands off to Update and
' UpdateNet, which write every column; getRowguid derives the row key from oggetto and codice. The
' rc property carries the outcome of the last operation ("OK", "NF" or an error text) from one
' call to the next. Updates and deletes of rows whose oggetto starts with
' SkippableMessages.skipMsgPrefix raise a global event.
Imports System.Xml.Serialization

''' <summary>
''' One row of seltaren_settings. oggetto names the setting, xml_settings holds its value, and codice is
''' the patient guid. Global settings are looked up with codice IS NULL, and callers pass Guid.Empty
''' to mean global.
''' </summary>
Public Class Record_Settings
    Inherits SerializableData
    Implements INetRecord
    Public Const TableName As String = "seltaren_settings"
    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property codice As Guid
    Public Property oggetto As String
    Public Property xml_settings As String
    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return TableName
        End Get
    End Property
    ''' <summary>
    ''' Holds "OK", "NF" or an error text from the last database operation, and it is excluded from
    ''' XML serialization. setValueByTipo and DeleteParametroTuttiPazienti read it after a call to
    ''' decide the next step.
    ''' </summary>
    <XmlIgnore()> Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Each member's name is stored as the oggetto text through ToString. Renaming a member changes
    ''' the key that is looked up, so rows saved under the old name are no longer found.
    ''' </summary>
    Public Enum enSettingGlobale
        agenda
        prepopolamento_sole
        verifica_consenso_rete
        forza_reimportazione_esenzioni
        ultima_riclassifica_comuni
    End Enum

    ''' <summary>
    ''' As with the global enum, the member name itself is the stored oggetto value.
    ''' </summary>
    Public Enum enSettingPaziente
        none
    End Enum

    Public Sub code() Implements INetRecord.code

    End Sub

    Public Sub decode() Implements INetRecord.decode

    End Sub
    ''' <summary>
    ''' rc starts as "NF", so an instance that was never read successfully counts as not found when
    ''' setValueByTipo picks between Insert and Update.
    ''' </summary>
    Public Sub New()
        oggetto = ""
        xml_settings = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub

    ''' <summary>
    ''' The INSERT carries only the key columns and the insertion stamp. xml_settings and the update
    ''' stamps are written by the Update that follows, which runs only if the insert returned "OK".
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        ' The key is computed rather than random, so inserting the same setting for the same
        ' patient twice targets the same rowguid.
        rowguid = getRowguid()

        Dim SQL As String = "INSERT seltaren_settings " & _
            "(rowguid," & _
            "codice," & _
            "oggetto," & _
            "inserimento_data," & _
            "inserimento_medico" & _
            ") " & _
            " VALUES (" & _
            ValidateData.SQLGuid(rowguid) & ", " & _
            ValidateData.SQLGuid(codice) & ", " & _
            ValidateData.SQLString(oggetto, 0, True) & ", " & _
            ValidateData.SQLDateTime(inserimento_data) & "," & _
            ValidateData.SQLString(inserimento_medico, 0, True) & _
            ")"
        rc = DB.ExecCommand(SQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Update(DB)
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Unlike Insert, this keeps inserimento_medico as it is and calls UpdateNet directly. The
    ''' aggiornamento fields are therefore written with the values the record already holds, not
    ''' stamped with the current user and time.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String

        rowguid = getRowguid()

        Dim SQL As String = "INSERT seltaren_settings " & _
                     "(rowguid," & _
                     "codice," & _
                     "oggetto," & _
                     "inserimento_data," & _
                     "inserimento_medico" & _
                     ") " & _
                     " VALUES (" & _
                     ValidateData.SQLGuid(rowguid) & ", " & _
                     ValidateData.SQLGuid(codice) & ", " & _
                     ValidateData.SQLString(oggetto, 0, True) & ", " & _
                     ValidateData.SQLDateTime(inserimento_data) & ", " & _
                     ValidateData.SQLString(inserimento_medico, 0, True) & _
                     ")"
        rc = DB.ExecCommand(SQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = UpdateNet(DB, False)
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Stamps the update time and the current user, then writes all columns through UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now

        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' With return_script True, the statement is returned with a trailing ";" and nothing is
    ''' executed, so no event is raised either. Otherwise the row is matched on rowguid and
    ''' token_postazione is cleared on every write.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim ultima_sicronizzazioneText = ""
        ' ultima_sincronizzazione is updated only when a network archive is configured; otherwise
        ' the column keeps its stored value.
        If DB.Archivio_Rete <> "" Then
            ultima_sicronizzazioneText = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        Dim SQL As String = _
            "UPDATE seltaren_settings set " & _
                "oggetto = " & ValidateData.SQLString(oggetto, 0, True) & "," & _
                "codice = " & ValidateData.SQLGuid(codice) & "," & _
                "xml_settings = " & ValidateData.SQLString(xml_settings, 0, True) & "," & _
                "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," & _
                "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," & _
                "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                "token_postazione = ''" & _
                ultima_sicronizzazioneText & _
                     " WHERE rowguid = '{" & Me.rowguid.ToString & "}'"
        If return_script Then
            Return SQL & ";"
        End If
        rc = DB.ExecCommand(SQL)

        ' The event fires after the command whatever rc it returned. For example, oggetto
        ' "skpMsg_esz_ABC" is stripped to "esz_ABC", which getByName resolves to the esz_xxx entry
        ' for "ABC".
        If Me.oggetto.StartsWith(SkippableMessages.skipMsgPrefix) Then
            GlobalEvents.raise_skipSettingsUpdate(SkippableMessages.skipMsgIDs.getByName(Me.oggetto.Replace(SkippableMessages.skipMsgPrefix, "")), Me.codice)
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Elimina le impostazioni per tutti i pazienti per il parametro selezionato
    ''' </summary>
    ''' <param name="idParametro">parametro da eliminare</param>
    ''' <param name="DB">connessione al db</param>
    ''' <returns>"OK" se l'eliminazione va a buon fine, il messaggio di errore altrimenti</returns>
    Public Shared Function DeleteParametroTuttiPazienti(ByVal idParametro As String, ByVal DB As SQL) As String
        ' Only patient rows are selected (codice IS NOT NULL), so the global value of the same
        ' parameter is left in place.
        Dim sel As String = "SELECT rowguid FROM seltaren_settings WHERE oggetto = " & ValidateData.SQLString(idParametro, 0, True) & " AND codice IS NOT NULL"
        Dim result_tb As New DataTable
        Dim rc As String = DB.GetDataTable(result_tb, sel)
        If rc <> "OK" Then
            Return rc
        End If
        ' Errors are gathered as text; each failing row adds a line break followed by its rc. For
        ' example, one failure among three rows returns a line break plus that error, and no
        ' failures return "OK".
        rc = ""
        For Each r As DataRow In result_tb.Rows
            Dim radio As New Record_Settings
            ' Each row is re-read in full before deletion so that Delete has oggetto and codice
            ' available for the skip-message event.
            radio.ReadByGuid(r("rowguid"), DB)
            If radio.rc = "OK" Then
                radio.Delete(DB)
            End If
            If radio.rc <> "OK" Then
                rc = rc & vbCrLf & radio.rc
            End If
        Next
        If rc = "" Then
            rc = "OK"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Interface entry point; it always asks for a logged delete.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' The row is logged in seltaren_cancellazioni only if the DELETE returned "OK". The rc returned is
    ''' then that of the log insert.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim SQL As String = "DELETE FROM seltaren_settings " & _
                " WHERE rowguid = '" & "{" & Me.rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(SQL)

        If rc <> "OK" Then
            Return rc
        Else
            SQL = "INSERT seltaren_cancellazioni " & _
                "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico) " & _
                 "VALUES (" & _
                 ValidateData.SQLString(TableName, 0, True) & "," & _
                 ValidateData.SQLGuid(rowguid) & "," & _
                 ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                 ValidateData.SQLString(aggiornamento_medico, 0, True) & _
                ")"
            rc = DB.execCommand_SQL(SQL)
            ' This runs only on the path where the DELETE succeeded, and it runs whatever the log
            ' insert returned.
            If Me.oggetto.StartsWith(SkippableMessages.skipMsgPrefix) Then
                GlobalEvents.raise_skipSettingsUpdate(SkippableMessages.skipMsgIDs.getByName(Me.oggetto.Replace(SkippableMessages.skipMsgPrefix, "")), Me.codice)
            End If

            Return rc
        End If
    End Function
    ''' <summary>
    ''' Global lookup only; the patient overload with Guid.Empty builds the same query.
    ''' </summary>
    Public Function ReadByTipo(settingName As String, ByRef DB As SQL) As String
        Dim SQL As String =
            "SELECT * FROM seltaren_settings WHERE oggetto = " & ValidateData.SQLString(settingName.ToString, 0, True) &
            " AND codice IS NULL"
        rc = Read(SQL, DB)
        Return rc
    End Function

    Public Function ReadByTipo(settingName As String, ByVal guid_paziente As Guid, ByRef DB As SQL) As String 'tutte le query riguadante le impostazioni riguardano oggetti inseriti con rowguid = hash di oggetto
        Dim SQL As String =
            "SELECT * FROM seltaren_settings WHERE oggetto = " & ValidateData.SQLString(settingName.ToString, 0, True)
        If guid_paziente.Equals(Guid.Empty) Then
            SQL = SQL & " AND codice IS NULL"
        Else
            ' The patient guid is compared as quoted text against codice.
            SQL = SQL & " AND codice = " & ValidateData.SQLString(guid_paziente.ToString, 0, True)
        End If
        rc = Read(SQL, DB)
        Return rc
    End Function
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid

        Dim SQL As String = _
            "SELECT * FROM seltaren_settings WHERE" & _
                " rowguid = '" & _rowguid.ToString & "'"

        rc = Read(SQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Only the first row of the view is loaded. An empty view gives "NF" and leaves the current
    ''' field values untouched.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        Else
            If Dw.Count > 0 Then
                rc = Load_Record(Dw, DB, 0)
            Else
                rc = "NF"
            End If
            Return rc
        End If

    End Function
    ''' <summary>
    ''' rowguid and oggetto are read straight from the row, while the other columns go through the
    ''' view's typed getters.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            With Me
                .rowguid = Dw(riga)("rowguid")
                .oggetto = Dw(riga)("oggetto")
                .codice = Dw.getGuidValue(riga, "codice")
                .xml_settings = Dw.getStringValue(riga, "xml_settings", True)
                .inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
                .aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
                .inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
                .aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
                .ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
                .rc = "OK"
            End With
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    Public Shared Function readValueByEnum_Globale(setting As enSettingGlobale, ByRef DB As SQL, Optional ByVal default_value As String = "") As String
        Return readValueByTipo(setting.ToString, Guid.Empty, DB, default_value)
    End Function

    Public Shared Function readValueByEnum_Paziente(setting As enSettingPaziente, guid_paziente As Guid, ByRef DB As SQL, Optional ByVal default_value As String = "") As String
        Return readValueByTipo(setting.ToString, guid_paziente, DB, default_value)
    End Function

    ''' <summary>
    ''' readValueByTipo returns the default whenever rc is not "OK", including on query errors.
    ''' SkippableMessages passes Nothing as the default, so a missing row can be told apart from an
    ''' empty stored value.
    ''' </summary>
    Public Shared Function readValueByTipo(settingName As String, ByVal guid_paziente As Guid, ByRef DB As SQL, Optional ByVal default_value As String = "") As String
        Dim radio As New Record_Settings()
        radio.ReadByTipo(settingName, guid_paziente, DB)
        If radio.rc = "OK" Then
            Return radio.xml_settings
        End If
        Return default_value
    End Function

    ''' <summary>
    ''' Imposta il valore di una configurazione che non deve fare riferimento ad un paziente
    ''' </summary>
    Public Shared Function setValueByEnum_Globale(value As String, setting As enSettingGlobale, ByRef DB As SQL) As String
        Return setValueByTipo(value, setting.ToString, Guid.Empty, DB)
    End Function

    ''' <summary>
    ''' Imposta il valore di una configurazione sulla base del codice del paziente passato come input
    ''' </summary>
    Public Shared Function setValueByEnum_Paziente(value As String, setting As enSettingPaziente, guid_paziente As Guid, ByRef DB As SQL) As String
        Return setValueByTipo(value, setting.ToString, guid_paziente, DB)
    End Function

    ''' <summary>
    ''' Imposta il valore di una configurazione sulla base del codice del paziente passato come input
    ''' </summary>
    Public Shared Function setValueByTipo(value As String, settingName As String, guid_paziente As Guid, ByRef DB As SQL) As String
        ' A failed read (either "NF" or an error) leads to Insert with a freshly computed rowguid.
        ' A successful read keeps the loaded rowguid and updates that row.
        Dim radio As New Record_Settings()
        radio.ReadByTipo(settingName, guid_paziente, DB)
        radio.xml_settings = value
        ' These are assigned after the read because a successful Load_Record would have
        ' overwritten them.
        radio.oggetto = settingName.ToString
        radio.codice = guid_paziente
        If radio.rc = "OK" Then
            Return radio.Update(DB)
        Else
            Return radio.Insert(DB)
        End If

    End Function
    ''' <summary>
    ''' For example, a global setting is keyed on vguid(oggetto), while a patient setting is keyed
    ''' on vguid(oggetto followed by the guid text). This matches the codice IS NULL versus codice =
    ''' guid split in ReadByTipo.
    ''' </summary>
    Private Function getRowguid() As System.Guid
        If codice.Equals(Guid.Empty) Then
            Return SQL.vguid(oggetto)
        Else
            Return SQL.vguid(oggetto & codice.ToString)
        End If
    End Function
    ''' <summary>
    ''' The fields are Guids, DateTimes and strings, so the shallow copy shares no mutable state
    ''' with the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB)
    End Function

    ''' <summary>
    ''' The interface version always executes the update instead of returning the script.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False)
    End Function

End Class

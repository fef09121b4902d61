' Maps one seltaren_promemoria row to properties and writes it back through SQL strings run by
' DB.ExecCommand. Every method reports its outcome as a status string, which is also kept in rc.
' Inserts first write a minimal row keyed by rowguid and then fill the other columns through the
' update path, so every insert and update ends in UpdateNet. Reads go from ReadByGuid through Read
' to Load_Record. Deletion removes the row and then records it in seltaren_cancellazioni.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient


''' <summary>
''' Reminder row of seltaren_promemoria. The promemoria text is encoded in the database whenever
''' DB.Archivio_Rete is not empty, and decoded again in memory after each write or load.
''' </summary>
Public Class Record_Promemoria
    Inherits SerializableData
    Implements INetRecord
    Public Const TableName As String = "seltaren_promemoria"

    Public Property rowguid() As System.Guid Implements INetRecord.rowguid
    Public Property codice() As System.Guid
    Public Property promemoria() As String
    Public Property scadenza() As Date
    Public Property inserimento_data() As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico() As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data() As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico() As String Implements INetRecord.aggiornamento_medico
    Public Property chiuso() As String
    Public Property ultima_sincronizzazione() As Date Implements INetRecord.ultima_sincronizzazione
    ''' <summary>
    ''' Each record has its own Security instance, and only code and decode use it, on the
    ''' promemoria text alone.
    ''' </summary>
    Dim mySec As New Security()

    ''' <summary>
    ''' Private, so the constant reaches callers only through INetRecord.TableName and not as a
    ''' public member of this class.
    ''' </summary>
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName

    ''' <summary>
    ''' Rewrites promemoria in place, so each call must be matched by a decode, or the in-memory
    ''' text stays in its stored form.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        promemoria = mySec.code(promemoria, False)
    End Sub

    Public Sub decode() Implements INetRecord.decode
        promemoria = mySec.decode(promemoria, False)
    End Sub

    ''' <summary>
    ''' Holds the status of the last operation and is left out of XML serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public Property rc() As String Implements INetRecord.rc
    Public Sub New()
        ' A fresh key is created here, so a new record can be inserted without the caller
        ' assigning rowguid.
        rowguid = System.Guid.NewGuid
        ' Nothing on a Guid gives Guid.Empty, and that value is written by UpdateNet unless the
        ' caller sets codice.
        codice = Nothing
        promemoria = ""
        scadenza = Today
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        chiuso = "N"
        ' Option Strict Off converts this string to a Date at run time, and the parse follows the
        ' current culture.
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub
    ''UTILIZZATE DA AGGIORNAMENTO
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' Only Insert fills a blank creator from the current user; InsertNet writes
        ' inserimento_medico exactly as it was set.
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If

        ' Only the key and creation columns go in here; the remaining columns come from the Update
        ' call below. If this fails, no update runs and nothing is logged.
        Dim strSQL As String = "INSERT seltaren_promemoria (rowguid,inserimento_data,inserimento_medico" &
        ") VALUES('{" & rowguid.ToString & "}'," &
        ValidateData.SQLDateTime(inserimento_data) & "," &
        ValidateData.SQLString(inserimento_medico, 0, True) &
        ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If

        ' The returned and logged status is the update's, while the logged SQL text is this
        ' INSERT.
        rc = Me.Update(DB, loggable)

        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)

        Return rc
    End Function
    ''UTILIZZATE DA LAVORO SEMPRE NET CON LOG
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        ' Same two-step insert as Insert, but it calls UpdateNet directly, so the aggiornamento
        ' fields keep whatever the caller set.
        Dim strSQL As String = "INSERT seltaren_promemoria (rowguid,inserimento_data,inserimento_medico)" &
        " VALUES('{" & rowguid.ToString & "}'," &
        ValidateData.SQLDateTime(inserimento_data) & "," &
        ValidateData.SQLString(inserimento_medico, 0, True) &
        ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If

        rc = Me.UpdateNet(DB, , loggable)

        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)

        Return rc
    End Function
    ''UTILIZZATE DA AGGIORNAMENTO
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' Update stamps the modification time and user, then delegates the whole write to
        ' UpdateNet.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Me.rc = UpdateNet(DB, , loggable)

        Return Me.rc
    End Function
    ''UTILIZZATE DA LAVORO SEMPRE NET CON LOG
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim str_ultima_sincronizzazione As String = ""
        Dim strSQL As String

        ' With a network archive set, the text is encoded before it is placed in the SQL, and
        ' ultima_sincronizzazione is set to now in the same statement. Otherwise that column is
        ' left untouched.
        If DB.Archivio_Rete <> "" Then
            code()
            str_ultima_sincronizzazione = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        ' Each update also clears token_postazione.
        strSQL = "UPDATE seltaren_promemoria set " &
        "codice = " & ValidateData.SQLGuid(codice) & "," &
        "promemoria = " & ValidateData.SQLString(promemoria, 0, True) & "," &
        "chiuso = " & ValidateData.SQLString(chiuso, 0, True) & "," &
        "scadenza = " & ValidateData.SQLDate(scadenza) & "," &
        "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," &
        "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," &
        "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," &
        "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," &
        "token_postazione = ''" &
        str_ultima_sincronizzazione &
        " WHERE rowguid = '{" & rowguid.ToString & "}'"

        ' In script mode the statement is returned with a trailing semicolon, without running or
        ' logging it, and rc is not changed. The decode restores the plain text that code()
        ' replaced.
        If return_script Then
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            Return strSQL & ";"
        End If

        rc = DB.ExecCommand(strSQL)
        ' Runs whatever ExecCommand returned, so the object holds plain text again even after a
        ' failed update.
        If DB.Archivio_Rete <> "" Then
            decode()
        End If

        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function
    ''NON CI SONO PROCEDURE CHE CANCELLANO TABELLE PICCOLE CHE UTILIZZANO QUESTO METODO
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        ' The interface form always logs the deletion.
        Return Delete(DB, tipo_canc, True)
    End Function
    Public Function Delete(ByRef DB As SQL, tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String

        ' Stamped first so the seltaren_cancellazioni row records when and by whom the deletion was
        ' made.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        strSQL = "DELETE FROM seltaren_promemoria " &
                    " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)

        ' The DELETE is logged before its status is checked, so failed attempts are logged too.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)

        ' On failure no seltaren_cancellazioni row is written, and the DELETE's status is
        ' returned.
        If rc <> "OK" Then
            Return rc
        End If


        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" &
        ValidateData.SQLString(TableName, 0, True) & "," &
        ValidateData.SQLGuid(rowguid) & "," &
        ValidateData.SQLDateTime(aggiornamento_data) & "," &
        ValidateData.SQLString(aggiornamento_medico, 0, True) & "," &
        ValidateData.SQLString(tipo_canc, 0, True) & ")"
        ' On success the caller gets the status of this second INSERT, not of the DELETE.
        rc = DB.ExecCommand(strSQL)


        Return rc
    End Function
    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String

        ' Me.rowguid is not set here; Load_Record takes it from the returned row.
        strSQL = "SELECT * FROM seltaren_promemoria WHERE " &
        "rowguid = '{" & _rowguid.ToString & "}'"

        rc = Read(strSQL, DB)
        Return rc
    End Function

    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim wDw As myDataView = Nothing

        Me.rc = DB.getView(wDw, strSQL, TableName)
        ' A failing getView status is passed back unchanged, and no fields are touched.
        If rc <> "OK" Then Return Me.rc

        If wDw.Count > 0 Then
            ' When several rows match, only the first one is loaded.
            rc = Load_Record(wDw, DB)
        Else
            rc = "NF"
        End If

        Return rc
    End Function
    ''' <summary>
    ''' Fills the properties from row riga of the view and returns "OK", or "NF" when the view is
    ''' empty.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            Me.rowguid = CType(Dw(riga).Item("rowguid"), System.Guid)
            ' A null codice leaves the property as it was, so a reused instance keeps its earlier
            ' codice.
            If Not IsDBNull(Dw(riga).Item("codice")) Then
                Me.codice = CType(Dw(riga).Item("codice"), System.Guid)
            End If
            Me.promemoria = Dw.getStringValue(riga, "promemoria", True)
            Me.chiuso = Dw.getStringValue(riga, "chiuso", True)
            Me.scadenza = Dw.getDateTimeValue(riga, "scadenza")
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            ' Stored text is decoded after loading, matching the encoding done in UpdateNet.
            If DB.Archivio_Rete <> "" Then
                decode()
            End If


            Me.rc = "OK"
        Else
            Me.rc = "NF"
        End If
        Return rc
    End Function
    Public Function clone() As Object Implements INetRecord.clone
        ' MemberwiseClone makes a shallow copy, so the clone shares this record's Security
        ' instance.
        Return Me.MemberwiseClone
    End Function

    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        ' The interface form of InsertNet always logs.
        Return InsertNet(DB, True)
    End Function

    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        ' The interface form runs the update instead of returning a script, and it always logs.
        Return UpdateNet(DB, , True)
    End Function

End Class

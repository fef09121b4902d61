' Maps one seltaren_attivita row onto a record object that reads, inserts, updates and deletes it
' through the SQL helper, returning each outcome as a string that is "OK" on success and also
' stored in rc. Inserting takes two steps: a minimal INSERT of the key and creation fields, then
' UpdateNet writes every other column, so the full column list lives in one statement. When
' DB.Archivio_Rete is set, UpdateNet encodes documento_rtf just before building its statement and
' decodes it straight after, and Load_Record decodes on read, so the object holds plain text
' between calls. Writes are passed to scrivi_log together with the GB logging switches.
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic

''' <summary>
''' One row of seltaren_attivita. When DB.Archivio_Rete is not empty, documento_rtf is held encoded in
''' the table and in plain text in this object.
''' </summary>
Public Class Record_Attivita : Inherits SerializableData : Implements INetRecord

    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property oggetto As String
    Public Property data_inizio As Date
    Public Property data_scadenza As Date
    Public Property data_promemoria As Date
    Public Property promemoria As String
    Public Property stato As String
    Public Property priorita As String
    Public Property categoria As String
    Public Property allegato As String
    Public Property documento_rtf As String
    Public Property path_name As String
    Public Property codice_referto As String
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione

    ''' <summary>
    ''' MemberwiseClone copies this reference rather than creating a new Security, so a clone and
    ''' its original share one instance.
    ''' </summary>
    Private mySec As New Security

    ''' <summary>
    ''' Replaces documento_rtf with its encoded form in place. Inside UpdateNet each call is
    ''' followed by decode on both of the method's return paths, so the object does not stay
    ''' encoded.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        documento_rtf = mySec.code(documento_rtf)
    End Sub


    Public Sub decode() Implements INetRecord.decode
        documento_rtf = mySec.decode(documento_rtf)
    End Sub

    Public Const TableName As String = "seltaren_attivita"
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return TableName
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' A new object gets a fresh key, empty strings rather than Nothing, promemoria "N", priorita
    ''' "normale" and an early ultima_sincronizzazione. rc stays "NF" until a read or write sets it.
    ''' data_inizio, data_scadenza and data_promemoria keep the Date default.
    ''' </summary>
    Sub New()
        rowguid = Guid.NewGuid
        oggetto = ""
        promemoria = "N"
        stato = ""
        priorita = "normale"
        categoria = ""
        allegato = ""
        documento_rtf = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        path_name = ""
        codice_referto = ""
        ' The string is converted to Date. Day and month are both 01, so the result does not
        ' depend on the culture's day and month order.
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub


    ''' <summary>
    ''' Fills inserimento_medico from the current user when it is empty, inserts the key row, then
    ''' calls Update, which also stamps aggiornamento_data and aggiornamento_medico. If the INSERT
    ''' fails, nothing is logged and its error is returned. Otherwise the INSERT text is logged
    ''' together with the rc of the update that followed it.
    ''' </summary>
    Function Insert(ByRef DB As SQL, Optional loggable As Boolean = True) As String

        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If

        Dim sql As String = "INSERT seltaren_attivita (rowguid,inserimento_data,inserimento_medico) VALUES(" _
        & "'{" & rowguid.ToString() & "}'" _
         & "," & SQLDateTime(inserimento_data) _
        & "," & SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(sql)
        If rc <> "OK" Then
            Return rc
        End If

        ' If this fails, the inserted row remains with only its three key and creation columns
        ' set.
        rc = Update(DB, loggable)

        scrivi_log(inserimento_data, TableName, rowguid, sql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)

        Return rc

    End Function


    ''' <summary>
    ''' Follows the same two steps as Insert but keeps inserimento_medico and both aggiornamento
    ''' fields exactly as the object holds them. It does this by calling UpdateNet directly instead
    ''' of Update.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL, Optional loggable As Boolean = True) As String

        Dim sql As String = "INSERT seltaren_attivita (rowguid,inserimento_data,inserimento_medico) VALUES(" _
         & "'{" & rowguid.ToString() & "}'" _
         & "," & SQLDateTime(inserimento_data) _
        & "," & SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(sql)
        If rc <> "OK" Then
            Return rc
        End If

        rc = UpdateNet(DB,, loggable)

        scrivi_log(inserimento_data, TableName, rowguid, sql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)

        Return rc

    End Function


    ''' <summary>
    ''' Stamps the current time and user as the last modifier, then writes all columns through
    ''' UpdateNet.
    ''' </summary>
    Function Update(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB,, loggable)
        Return rc

    End Function

    ''' <summary>
    ''' Esegue un Update di un record esistente aggiornando tutte le informazioni del record.
    ''' </summary>
    ''' <param name="DB">Database di riferimento.</param>
    ''' <param name="return_script">Default=False; se =True si limita a restituire lo script senza eseguire l'aggiornamento, altrimenti esegue l'aggiornamento.</param>
    ''' <returns>Ritorna una stringa di errore che in caso di corretta esecuzione vale "OK".</returns>
    Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional loggable As Boolean = True) As String

        ' sql0 stays empty for a local archive. As a result, ultima_sincronizzazione is written,
        ' set to now, only when Archivio_Rete is set.
        Dim sql0 As String = ""
        If DB.Archivio_Rete <> "" Then
            ' Encodes documento_rtf in place so that SQLString below embeds the encoded text.
            code()
            sql0 = ",ultima_sincronizzazione = " & SQLDateTime(Now)
        End If

        ' Every column except rowguid is rewritten from the object, and token_postazione is always
        ' cleared.
        Dim sql As String = "UPDATE seltaren_attivita set oggetto = " _
         & SQLString(oggetto) _
        & ",data_inizio = " & SQLDateTime(data_inizio) _
        & ",data_scadenza = " & SQLDateTime(data_scadenza) _
        & ",data_promemoria = " & SQLDateTime(data_promemoria) _
        & ",promemoria = " & SQLString(promemoria) _
        & ",stato = " & SQLString(stato) _
        & ",priorita = " & SQLString(priorita) _
        & ",categoria = " & SQLString(categoria) _
        & ",allegato = " & SQLString(allegato) _
        & ",path_name = " & SQLString(path_name) _
        & ",codice_referto = " & SQLString(codice_referto) _
        & ",documento_rtf = " & SQLString(documento_rtf) _
        & ",inserimento_data = " & SQLDateTime(inserimento_data) _
        & ",inserimento_medico = " & SQLString(inserimento_medico) _
        & ",aggiornamento_data = " & SQLDateTime(aggiornamento_data) _
        & ",aggiornamento_medico = " & SQLString(aggiornamento_medico) _
        & ",token_postazione = ''" & sql0 _
        & " WHERE rowguid = '{" & rowguid.ToString() & "}'"
        ' With return_script True this returns before the decode below, so documento_rtf is
        ' decoded here first.
        If return_script Then
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            Return sql & ";"
        End If

        ' decode runs whatever rc is, so a failed write still leaves plain text in the object.
        rc = DB.ExecCommand(sql)
        If DB.Archivio_Rete <> "" Then
            decode()
        End If
        ' The log entry is dated with aggiornamento_data. After InsertNet, that is the value the
        ' object already held, not the current time.
        scrivi_log(aggiornamento_data, TableName, rowguid, sql, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc

    End Function

    ''' <summary>
    ''' Interface form: it always logs the DELETE.
    ''' </summary>
    Function Delete(ByRef DB As SQL, ByVal Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' Deletes the row, then records the deletion in seltaren_cancellazioni so it can be synchronised.
    ''' No deletion record is written if the DELETE fails. If the second INSERT fails, the row is
    ''' already gone and its error is returned. Only the DELETE is logged.
    ''' </summary>
    Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim sql As String = "DELETE FROM seltaren_attivita  WHERE rowguid = '{" & rowguid.ToString() & "}'"
        rc = DB.ExecCommand(sql)
        scrivi_log(aggiornamento_data, TableName, rowguid, sql, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        End If
        sql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " _
            & "VALUES(" & SQLString(TableName) _
            & "," & SQLGuid(rowguid) _
            & "," & SQLDateTime(aggiornamento_data) _
            & "," & SQLString(aggiornamento_medico) _
            & "," & SQLString(tipo_canc) & ")"
        rc = DB.ExecCommand(sql)
        Return rc
    End Function

    Function ReadByGuid(_rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_attivita WHERE rowguid = '{" & _rowguid.ToString() & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Single quotes in cr are doubled so the value stays one SQL literal; for example, O'Neil
    ''' becomes 'O''Neil'. If several rows share the code, only the first row of the view is loaded.
    ''' </summary>
    Function ReadByCodiceReferto(cr As String, ByRef DB As SQL) As String
        Dim strSQL = "SELECT * FROM seltaren_attivita WHERE codice_referto = '" & Replace(cr, "'", "''") & "'"
        rc = Read(strSQL, DB)
        Return rc

    End Function


    ''' <summary>
    ''' Returns getView's error unchanged, "NF" when no row matches, and otherwise the result of
    ''' Load_Record for row 0.
    ''' </summary>
    Private Function Read(strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB)
        Else
            rc = "NF"
        End If

        Return rc

    End Function

    ''' <summary>
    ''' Fills every field from row riga. It only checks that the view is not empty, so riga must be
    ''' a valid index. When Archivio_Rete is set, documento_rtf is decoded after loading, matching
    ''' the form UpdateNet stored.
    ''' </summary>
    Function Load_Record(Dw As myDataView, ByRef DB As SQL, Optional riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = CType(Dw(riga)("rowguid"), Guid)
            oggetto = Dw.getStringValue(riga, "oggetto", True)
            data_inizio = Dw.getDateTimeValue(riga, "data_inizio")
            data_scadenza = Dw.getDateTimeValue(riga, "data_scadenza")
            data_promemoria = Dw.getDateTimeValue(riga, "data_promemoria")
            promemoria = Dw.getStringValue(riga, "promemoria", True)
            stato = Dw.getStringValue(riga, "stato", True)
            priorita = Dw.getStringValue(riga, "priorita", True)
            categoria = Dw.getStringValue(riga, "categoria", True)
            allegato = Dw.getStringValue(riga, "allegato", True)
            path_name = Dw.getStringValue(riga, "path_name", True)
            codice_referto = Dw.getStringValue(riga, "codice_referto", True)
            documento_rtf = Dw.getStringValue(riga, "documento_rtf", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            If DB.Archivio_Rete <> "" Then
                decode()
            End If

            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc

    End Function


    ''' <summary>
    ''' Makes a shallow copy. Strings and dates carry over as they are, and mySec is shared with the
    ''' original.
    ''' </summary>
    Function clone() As Object Implements INetRecord.clone
        Return MyBase.MemberwiseClone
    End Function


    ''' <summary>
    ''' The interface entry points use the optional defaults: writes are logged, and UpdateNet
    ''' executes its statement instead of returning the script.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB,)
    End Function

    Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB,,)
    End Function
End Class

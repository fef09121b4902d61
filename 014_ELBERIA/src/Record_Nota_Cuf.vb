' Maps one row of seltaren_note_cuf to an in-memory record and moves it to and from the database
' through SQL strings built by hand. Insert and InsertNet first write a bare row holding only the
' key and insertion fields, then fill every other column through Update or UpdateNet. Update
' stamps the modification fields before it delegates; the Net variants keep whatever values the
' object already holds. When DB.Archivio_Rete is non-empty, descrizione and nota_cuf go through
' mySec.code before the SQL is built and through decode afterwards, and Load_Record decodes after
' reading, so the in-memory fields stay decoded. The rc property keeps the status string of the
' last operation, where "OK" means success.
Imports System.Data.SqlTypes


Public Class Record_Nota_Cuf
    Inherits SerializableData
    Implements INetRecord

    ''' <summary>
    ''' A new Guid is made at construction. The UPDATE and DELETE statements match rows by this key,
    ''' so ReadByGuid or Load_Record must overwrite it before an existing row can be changed.
    ''' </summary>
    Public Property rowguid As Guid = Guid.NewGuid Implements INetRecord.rowguid
    Public Property codice As Guid
    Public Property descrizione As String = ""
    Public Property nota_cuf As String = ""
    Public Property piano_terapeutico As String = ""
    ''' <summary>
    ''' The string literal becomes a DateTime through Visual Basic's implicit string-to-date
    ''' conversion when the object is constructed.
    ''' </summary>
    Public Property scadenza As DateTime = "01/01/1800"
    Public Property inserimento_data As DateTime = Now Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String = "" Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime = Now Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String = "" Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime = "01/01/1800" Implements INetRecord.ultima_sincronizzazione
    Public Const TableName As String = "seltaren_note_cuf"


    ''' <summary>
    ''' This is private, so the table name reaches callers only through the INetRecord interface or
    ''' the public constant.
    ''' </summary>
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    <Xml.Serialization.XmlIgnore()> _
    Public Property rc As String = "NF" Implements INetRecord.rc
    Private mySec As New Security


    ''' <summary>
    ''' Only descrizione and nota_cuf are transformed here; piano_terapeutico is stored as it is.
    ''' The fields are changed in place, so each call must be matched by a decode.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        Me.descrizione = mySec.code(Me.descrizione, False)
        Me.nota_cuf = mySec.code(Me.nota_cuf, False)
    End Sub


    Public Sub decode() Implements INetRecord.decode
        Me.descrizione = mySec.decode(Me.descrizione, False)
        Me.nota_cuf = mySec.decode(Me.nota_cuf, False)
    End Sub


    ''' <summary>
    ''' If the bare INSERT fails, its status is returned before Update runs and before anything is
    ''' logged. Otherwise the log line pairs the INSERT text with the status of the following
    ''' Update.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        If Me.inserimento_medico = "" Then Me.inserimento_medico = DB.CodiceFiscaleUtente

        Dim sSQL As String = "INSERT seltaren_note_cuf (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(sSQL)
        If rc <> "OK" Then Return rc

        rc = Update(DB, loggable)
        log_line.scrivi_log(Me.inserimento_data, Me.TableName, Me.rowguid, sSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function


    ''' <summary>
    ''' Unlike Insert, this keeps inserimento_medico as it is and calls UpdateNet, so the
    ''' modification stamps the record already carries are written unchanged.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        Dim sSQL As String = "INSERT seltaren_note_cuf (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(sSQL)
        If rc <> "OK" Then Return rc

        rc = UpdateNet(DB, False, loggable)
        log_line.scrivi_log(Me.inserimento_data, Me.TableName, Me.rowguid, sSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function


    ''' <summary>
    ''' The modification stamps are set on the object before UpdateNet runs, so they stay on the
    ''' object even if the UPDATE fails.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function


    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        ' This local shadows the property of the same name and holds an SQL fragment. It stays
        ' empty without a network archive, which leaves that column untouched.
        Dim ultima_sincronizzazione As String = ""
        If DB.Archivio_Rete <> "" Then
            code()
            ultima_sincronizzazione = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        ' Every data column is rewritten from the object, the insertion fields included, and
        ' token_postazione is always cleared.
        Dim sSQL As String = "UPDATE seltaren_note_cuf set codice = " & ValidateData.SQLGuid(Me.codice) & _
                             ",descrizione = " & ValidateData.SQLString(Me.descrizione, 0, True) & _
                             ",piano_terapeutico = " & ValidateData.SQLString(Me.piano_terapeutico, 0, True) & _
                             ",nota_cuf = " & ValidateData.SQLString(Me.nota_cuf, 0, True) & _
                             ",scadenza = " & ValidateData.SQLDateTime(Me.scadenza) & _
                             ",inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & _
                             ",inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico, 0, True) & _
                             ",aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & _
                             ",aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & _
                             ",token_postazione = ''" & _
                             ultima_sincronizzazione & _
                             " WHERE rowguid = '{" & Me.rowguid.ToString & "}'"
        ' In script mode the statement comes back with a trailing semicolon and is neither run nor
        ' logged. The fields are still decoded so the object stays readable.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return (sSQL & ";")
        End If

        rc = DB.ExecCommand(sSQL)
        If DB.Archivio_Rete <> "" Then decode()
        ' The update is logged whatever status ExecCommand returned.
        log_line.scrivi_log(Me.aggiornamento_data, Me.TableName, Me.rowguid, sSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function


    ''' <summary>
    ''' The interface overload always logs.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' The stamps set here stay on the object after the row is gone, and they become the date and
    ''' user of the seltaren_cancellazioni entry.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim sSQL As String = "DELETE FROM seltaren_note_cuf " & _
                             " WHERE rowguid = '{" & Me.rowguid.ToString & "}'"
        rc = DB.ExecCommand(sSQL)
        log_line.scrivi_log(Me.aggiornamento_data, Me.TableName, Me.rowguid, sSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        ' The deletion is registered in seltaren_cancellazioni only when the DELETE returned "OK". The
        ' log line is written either way.
        If rc <> "OK" Then Return rc

        sSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" _
                & ValidateData.SQLString(Me.TableName, 0, True) & "," _
                & ValidateData.SQLGuid(Me.rowguid) & "," _
                & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," _
                & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," _
                & ValidateData.SQLString(tipo_canc, 0, True) & ")"
        ' The caller gets the status of this second INSERT, so "OK" means both the delete and its
        ' registration succeeded.
        rc = DB.ExecCommand(sSQL)
        Return rc
    End Function


    ''' <summary>
    ''' The Guid is wrapped in braces in the same way the write statements do it.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim sSQL As String = "SELECT * FROM seltaren_note_cuf" & _
                             " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(sSQL, DB)
        Return rc
    End Function


    ''' <summary>
    ''' A failure from getView is passed back as it is, and an empty result gives "NF". Otherwise
    ''' only the first row is loaded.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim DW As myDataView = Nothing
        rc = DB.getView(DW, strSQL, Me.TableName)
        If rc <> "OK" Then Return rc

        If DW.Count > 0 Then
            rc = Load_Record(DW, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function


    ''' <summary>
    ''' Only Count is checked, not whether riga is within range. A NULL codice leaves the previous
    ''' value in place, and decoding runs after every field has been assigned.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            Me.rowguid = Dw(riga).Item("rowguid")
            If Not IsDBNull(Dw(riga).Item("codice")) Then
                Me.codice = Dw(riga).Item("codice")
            End If
            Me.descrizione = Dw.getStringValue(riga, "descrizione", True)
            Me.piano_terapeutico = Dw.getStringValue(riga, "piano_terapeutico", True)
            Me.nota_cuf = Dw.getStringValue(riga, "nota_cuf", True)
            Me.scadenza = Dw.getDateTimeValue(riga, "scadenza")
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            If DB.Archivio_Rete <> "" Then Me.decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function


    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone and the original share the same mySec
    ''' instance.
    ''' </summary>
    Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function


    ''' <summary>
    ''' The interface overload always logs.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' The interface overload executes the statement rather than returning it, and logs.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
End Class

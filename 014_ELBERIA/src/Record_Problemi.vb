' Maps one row of seltaren_problemi, a problem entry with start and end dates, ICD code, closed
' flag and optional parent problem, and also exposes it through INetRecord. Insert and InsertNet
' add only the key and insertion columns and then call Update or UpdateNet, which builds a single
' UPDATE for the other columns. On a shared archive (non-empty DB.Archivio_Rete) code transforms
' problema and codice_icd through mySec before the UPDATE and decode restores them afterwards;
' Load_Record decodes after reading. Inserts, updates and deletes pass their SQL and result to
' log_line.scrivi_log together with the loggable flag and the matching GB log settings.
Option Strict Off
Option Explicit On

''' <summary>
''' Problem-list row in seltaren_problemi, keyed by rowguid and also handled through INetRecord. rc holds
''' the outcome of the last operation: "OK", "NF" when no row is found, or what the database layer
''' returned.
''' </summary>
Public Class Record_Problemi
    Inherits SerializableData
    Implements INetRecord


    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property codice As System.Guid ' UUID del riferimento del record di problema cui si riferisce
    Public Property data_inizio As Date
    Public Property data_fine As Date
    Public Property problema As String
    Public Property codice_icd As String
    Public Property chiuso As Char
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    Public Property PaS As String
    Public Property problemaPadre As System.Guid ' UUID del riferimento del record di problema padre cui si riferisce

    Public Const TableName As String = "seltaren_problemi" 'aggiunto per il log
    ''' <summary>
    ''' Holds TableName for the private INetRecord.TableName implementation below, so interface
    ''' callers reach the table name without the constant.
    ''' </summary>
    Private _myTableName As String = TableName 'aggiunto per il log pubblicata in interface di INetRecord
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    ''' <summary>
    ''' Used by code and decode; a clone shares this same instance with the original, because
    ''' MemberwiseClone copies the reference.
    ''' </summary>
    Private mySec As New Security


    <Xml.Serialization.XmlIgnoreAttribute()> Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' code and decode work in pairs: UpdateNet runs code to write transformed text and then decode
    ''' so the object holds plain text again, while Load_Record only decodes.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        problema = mySec.code(problema, False)
        codice_icd = mySec.code(codice_icd, False)
    End Sub
    Public Sub decode() Implements INetRecord.decode
        problema = mySec.decode(problema, False)
        codice_icd = mySec.decode(codice_icd, False)
    End Sub
    ''' <summary>
    ''' A new object gets a fresh rowguid, data_inizio at Today, data_fine and
    ''' ultima_sincronizzazione at a fixed early date literal, PaS "S", chiuso "N", empty strings,
    ''' audit times at Now and rc "NF"; problemaPadre stays Guid.Empty.
    ''' </summary>
    Public Sub New()


        rowguid = System.Guid.NewGuid
        codice = Guid.Empty
        data_inizio = Today
        data_fine = "01/01/1800"
        problema = ""
        codice_icd = ""
        PaS = "S"
        ' chiuso is a Char, so the one-letter string is converted under Option Strict Off.
        chiuso = "N"
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strsql As String = "INSERT seltaren_problemi (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & validatedata.SQLDateTime(inserimento_data) & "," & validatedata.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then Return rc
        rc = Me.Update(DB, loggable)
        ' Reached only if the INSERT succeeded. scrivi_log gets the INSERT text but rc from the
        ' following Update, so an update failure is logged against the insert statement; Update
        ' has already logged its own UPDATE.
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        Dim strsql As String = "INSERT seltaren_problemi (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & validatedata.SQLDateTime(inserimento_data) & "," & validatedata.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then Return rc
        ' UpdateNet runs with return_script left False, so the UPDATE is executed and logged, with
        ' the audit fields written exactly as set on the object.
        rc = Me.UpdateNet(DB, , loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Stamps the update time and user, then delegates; loggable flows through to UpdateNet's log
    ''' call.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String


        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, , loggable)


        Return rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim extra As String = ""
        If DB.Archivio_Rete <> "" Then
            Me.code()
            extra = ",ultima_sincronizzazione = " & validatedata.SQLDateTime(Now)
        End If

        ' Every column except rowguid and ultima_sincronizzazione is rewritten, both guids through
        ' SQLGuid; token_postazione is cleared on each write.
        Dim strsql As String = "UPDATE seltaren_problemi set codice = " & validatedata.SQLGuid(codice) & ",data_inizio = " & validatedata.SQLDateTime(data_inizio) & ",data_fine = " & validatedata.SQLDateTime(data_fine) & ",problema = " & validatedata.SQLString(problema, 0, True) & ",codice_icd = " & validatedata.SQLString(codice_icd, 0, True) & ",chiuso = " & validatedata.SQLString(chiuso, 0, True) & ",inserimento_data = " & validatedata.SQLDateTime(inserimento_data) & ",inserimento_medico = " & validatedata.SQLString(inserimento_medico, 0, True) & ",aggiornamento_data = " & validatedata.SQLDateTime(aggiornamento_data) & ",aggiornamento_medico = " & validatedata.SQLString(aggiornamento_medico, 0, True) & ",PaS = " & validatedata.SQLString(PaS, 0, True) & ",problemaPadre = " & validatedata.SQLGuid(problemaPadre) & ",token_postazione = ''" & extra & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' On this path nothing runs, but on a shared archive problema and codice_icd are still
        ' decoded so the record keeps plain text.
        If return_script = True Then
            If DB.Archivio_Rete <> "" Then Me.decode()
            Return strsql & ";"
        Else
            rc = DB.ExecCommand(strsql)
            If DB.Archivio_Rete <> "" Then Me.decode()
            ' Logged after decode, with aggiornamento_data as the log time; the script path writes
            ' no log and leaves rc unchanged.
            log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strsql, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
            Return rc
        End If
    End Function


    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strsql As String = "SELECT * FROM seltaren_problemi WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strsql, DB)
        Return rc
    End Function
    ''' <summary>
    ''' INetRecord entry point: forwards to the overload below with logging on.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String

        ' These two values become the time and user of both the log entry and the
        ' seltaren_cancellazioni row.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strsql As String = "DELETE FROM seltaren_problemi  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strsql)
        ' The log entry is written before rc is checked, so failed deletes are logged too; the
        ' seltaren_cancellazioni insert below is not logged.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strsql, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)

        ' A failed delete leaves no entry in seltaren_cancellazioni.
        If rc <> "OK" Then Return rc
        strsql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & validatedata.SQLString(TableName, 0, True) & "," & validatedata.SQLGuid(rowguid) & "," & validatedata.SQLDateTime(aggiornamento_data) & "," & validatedata.SQLString(aggiornamento_medico, 0, True) & "," & validatedata.SQLString(tipo_canc, 0, True) & ")"
        ' rc ends as the result of this insert, which is not passed to scrivi_log.
        rc = DB.ExecCommand(strsql)

        Return rc
    End Function

    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim dw As myDataView = Nothing
        ' A getView failure is returned as is; an empty view gives "NF" and leaves the fields
        ' unchanged.
        rc = DB.getView(dw, strSQL, TableName)
        If rc <> "OK" Then Return rc
        If dw.Count > 0 Then
            rc = Me.Load_Record(dw, DB)
        Else
            rc = "NF"
        End If

        Return rc
    End Function
    ''' <summary>
    ''' Copies the row at index riga (default 0); the Count check only tests that the view is not
    ''' empty. codice and problemaPadre are assigned only when the cell is not DBNull, so a null
    ''' keeps what the object held before, such as Guid.Empty on a fresh object or the previous
    ''' row's value when one instance is reused across rows.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            Me.rowguid = Dw.Item(riga)("rowguid")
            If Not IsDBNull(Dw.Item(riga)("codice")) Then codice = CType(Dw.Item(riga)("codice"), Guid)
            If Not IsDBNull(Dw.Item(riga)("problemaPadre")) Then problemaPadre = CType(Dw.Item(riga)("problemaPadre"), Guid)
            data_inizio = Dw.getDateTimeValue(riga, "data_inizio")
            data_fine = Dw.getDateTimeValue(riga, "data_fine")
            problema = Dw.getStringValue(riga, "problema", True)
            codice_icd = Dw.getStringValue(riga, "codice_icd", True)
            ' The string is converted to the Char chiuso, keeping its first character.
            chiuso = Dw.getStringValue(riga, "chiuso", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            PaS = Dw.getStringValue(riga, "PaS", True)
            If DB.Archivio_Rete <> "" Then Me.decode()
            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc
    End Function

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy: guids and dates are copied as values, while strings
    ''' and mySec are shared references.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' INetRecord versions: logging is forced on and UpdateNet runs with return_script False, so
    ''' the statement is executed.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, , True)
    End Function

End Class

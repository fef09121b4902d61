' Maps seltaren_diario rows to properties: a codice, a versione and one RTF document. Each write
' path first compares the document length with dimensione, a string read through Val, and returns
' "TG" without touching the database when the document is longer. As in Record_Diabete, an insert
' writes only rowguid and the insertion stamp, then calls the update path for the remaining
' columns. Reads pass through Read and Load_Record and decode the document when Archivio_Rete is
' non-empty. The INetRecord entry points use obj_Parametri.Dimensione_Documenti as the limit and
' always log.
Option Strict Off
Option Explicit On
Imports System.Xml.Serialization
''' <summary>
''' One row of seltaren_diario, a versioned RTF document. Writes and deletes go through
''' log_line.scrivi_log, with loggable passed along.
''' </summary>
Public Class Record_Diario
    Inherits SerializableData
    Implements INetRecord
    Public Const TableName As String = "seltaren_diario"
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    ''' <summary>
    ''' code and decode both use this instance; clone shares it with the copy.
    ''' </summary>
    Dim mySec As New Security

    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property codice As System.Guid
    Public Property versione As Integer
    Public Property documento_rtf As String
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    <XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' Encodes the document in place; each call must be paired with decode so the text is never
    ''' encoded twice.
    ''' </summary>
    Sub code() Implements INetRecord.code
        documento_rtf = mySec.code(documento_rtf, False)
    End Sub
    Sub decode() Implements INetRecord.decode
        documento_rtf = mySec.decode(documento_rtf, False)
    End Sub
    ''' <summary>
    ''' Defaults give a usable new record: a fresh rowguid, versione 0, empty text and a fixed early
    ''' ultima_sincronizzazione. rc stays "NF" until a read or write succeeds.
    ''' </summary>
    Public Sub New()
        rowguid = Guid.NewGuid()
        codice = Guid.Empty
        versione = 0
        documento_rtf = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = CDate("01/01/1800")
        rc = "NF"
    End Sub
    Public Function Insert(ByRef DB As SQL, ByVal dimensione As String, Optional ByVal loggable As Boolean = True) As String
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente()
        End If
        ' Val reads the leading number in dimensione. For example, with "5000" a 5001-character
        ' document returns "TG" before any SQL runs. Text that starts with no digits gives 0,
        ' which rejects any non-empty document.
        If documento_rtf.Length > Val(dimensione) Then
            rc = "TG"
            Return rc
        End If
        Dim strsql As String
        strsql = "INSERT seltaren_diario (rowguid,inserimento_data,inserimento_medico)" _
                    & " VALUES('{" & rowguid.ToString & "}'," _
                    & SQLDateTime(inserimento_data) & "," _
                    & SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        End If
        ' Update restamps the aggiornamento fields and runs the full UPDATE, which also calls
        ' scrivi_log. A successful insert is therefore logged twice: the UPDATE there and the
        ' INSERT on the next line.
        rc = Update(DB, dimensione, loggable)
        ' Logs the INSERT text with inserimento_data and the rc from Update. An INSERT that fails
        ' returns above, so this line is never reached in that case.
        Call log_line.scrivi_log(inserimento_data, TableName, rowguid, strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Same length check and two-step write as Insert, but inserimento_medico and both
    ''' aggiornamento stamps are kept as they are.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, ByVal dimensione As String, Optional ByVal loggable As Boolean = True) As String
        If documento_rtf.Length > Val(dimensione) Then
            rc = "TG"
            Return rc
        End If
        Dim strsql As String
        strsql = "INSERT seltaren_diario (rowguid,inserimento_data,inserimento_medico)" _
                    & " VALUES('{" & rowguid.ToString & "}'," _
                    & SQLDateTime(inserimento_data) & "," _
                    & SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB, dimensione, False, loggable)
        Call log_line.scrivi_log(inserimento_data, TableName, rowguid, strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    Public Function Update(ByRef DB As SQL, ByVal dimensione As String, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente()
        rc = UpdateNet(DB, dimensione, False, loggable)
        Return rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL, ByVal dimensione As String, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim strsql_sinc As String = ""
        ' The limit applies to the plain text, because the check runs before code; it is repeated
        ' here because Update reaches this method directly.
        If documento_rtf.Length > Val(dimensione) Then
            Return "TG"
        End If
        ' With a networked archive, the encoded document is what gets written, and
        ' ultima_sincronizzazione is set to now; otherwise that column is left untouched.
        If DB.Archivio_Rete <> "" Then
            code()
            strsql_sinc = ",ultima_sincronizzazione = " & SQLDateTime(Now)
        End If
        Dim strsql As String
        strsql = "UPDATE seltaren_diario set " _
        & "codice = " & SQLGuid(codice) _
        & ",documento_rtf = " & SQLString(documento_rtf, 0, True) _
        & ",versione = " & SQLInteger(versione) _
        & ",inserimento_data = " & SQLDateTime(inserimento_data) _
        & ",inserimento_medico = " & SQLString(inserimento_medico, 0, True) _
        & ",aggiornamento_data = " & SQLDateTime(aggiornamento_data) _
        & ",aggiornamento_medico = " & SQLString(aggiornamento_medico, 0, True) _
	& ",token_postazione = ''" _
	& strsql_sinc _
            & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' Returns without running or logging. With a networked archive the document is decoded
        ' first.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strsql & ";"
        End If
        rc = DB.ExecCommand(strsql)
        ' Decoding runs even after a failed write, so the property returns to plain text in every
        ' case.
        If DB.Archivio_Rete <> "" Then
            decode()
        End If
        ' Logged whatever ExecCommand returned, with its rc passed along. With a networked
        ' archive, the logged statement holds the encoded document.
        Call log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strsql, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' The INetRecord entry point always deletes with logging on.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        Return Delete(DB, tipo_canc, True)
    End Function
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente()
        Dim strsql As String = "DELETE FROM seltaren_diario " _
            & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strsql)
        ' Logging happens before rc is checked, so failed deletes are logged too; the
        ' seltaren_cancellazioni insert below is not logged.
        Call log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strsql, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        End If
        ' Records the table, the deleted rowguid, and the time and user stamped above. This runs
        ' only after the DELETE succeeded, and its rc becomes the result.
        strsql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" _
                    & " VALUES(" & SQLString(TableName, 0, True) _
                    & "," & SQLGuid(rowguid) _
                    & "," & SQLDateTime(aggiornamento_data) _
                    & "," & SQLString(aggiornamento_medico, 0, True) _
                    & "," & SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        Return rc
    End Function
	''' <summary>
	''' Read loads only the first row this query returns, and the query sets no order among rows
	''' sharing a codice.
	''' </summary>
	Function ReadByCodice(ByVal _codice As System.Guid, ByRef DB As SQL) As String
		Dim strsql As String
		strsql ="SELECT * FROM seltaren_diario WHERE codice = '{" & _codice.ToString & "}'"
		rc = Read(strsql, DB)
    	Return rc
    End Function
    Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strsql As String
        strsql ="SELECT * FROM seltaren_diario WHERE rowguid = '{" & _rowguid.ToString & "}'"

        rc = Read(strsql, DB)
    	Return rc
    End Function
	
	''' <summary>
	''' Shared by both lookups. An empty result gives "NF" and leaves the properties as they were.
	''' </summary>
	Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
		Dim Dw As ELBERIA.myDataView = Nothing
		rc = DB.getView(Dw, strSQL, TableName)
		If rc <> "OK" Then
			Return rc
		End If
		If Dw.Count > 0 Then
			rc = Load_Record(Dw, DB, 0)
		Else
			rc = "NF"
		End If
		Return rc
	End Function
	''' <summary>
	''' Fills the properties from row riga; only emptiness is checked, so riga must be a valid
	''' index. When the codice column is DBNull, codice keeps its current value.
	''' </summary>
	Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
		If Dw.Count > 0 Then
			rowguid = Dw.Item(riga).Item("rowguid")
            If Not IsDBNull(Dw.Item(riga).Item("codice")) Then
                codice = Dw.Item(riga).Item("codice")
            End If
			
			documento_rtf = Dw.getStringValue(riga,"documento_rtf", True)
			versione = Dw.getIntegerValue(riga,"versione")
			inserimento_data = Dw.getDateTimeValue(riga,"inserimento_data")
			aggiornamento_data = Dw.getDateTimeValue(riga,"aggiornamento_data")
			inserimento_medico = Dw.getStringValue(riga,"inserimento_medico", True)
			aggiornamento_medico = Dw.getStringValue(riga,"aggiornamento_medico", True)
			ultima_sincronizzazione = Dw.getDateTimeValue(riga,"ultima_sincronizzazione")
			' Stored documents in a networked archive are encoded, so decoding here keeps
			' documento_rtf in plain text.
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
    ''' Makes a shallow copy; mySec stays shared between the original and the copy.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Supplies the configured document size limit and turns logging on for the INetRecord insert.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, obj_Parametri.Dimensione_Documenti, True)
    End Function
    ''' <summary>
    ''' Executes the statement instead of returning it, with the configured size limit and logging
    ''' on.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, obj_Parametri.Dimensione_Documenti, False, True)
    End Function

End Class

' Maps one seltaren_diabete row to properties and builds its SQL by string concatenation. A new
' row is written in two steps. Insert or InsertNet first inserts only rowguid and the insertion
' stamp. Update or UpdateNet then writes every other column with an UPDATE keyed on rowguid, so
' the row is complete only when both steps succeed. Reads go from ReadByGuid to Read to
' Load_Record, which fills the properties and decodes the documents when Archivio_Rete is
' non-empty. Each operation stores its outcome in rc as well as returning it: "OK" on success,
' "NF" when no row was found.
Option Strict Off
Option Explicit On
Imports System.Xml.Serialization
''' <summary>
''' One row of seltaren_diabete. While a networked archive is set, the two document fields hold encoded
''' text only during a write; they are plain text in memory the rest of the time.
''' </summary>
Public Class Record_Diabete
    Inherits SerializableData
    Implements INetRecord
    Public Const TableName As String = "seltaren_diabete"
    ''' <summary>
    ''' Exposes the shared TableName constant through INetRecord without adding another public
    ''' member.
    ''' </summary>
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    ''' <summary>
    ''' Used by both code and decode; clone copies this reference, so a cloned record shares the
    ''' same Security instance.
    ''' </summary>
    Dim mySec As New Security
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property codice As System.Guid
    Public Property numero As Integer
    Public Property data_referto As Date
    Public Property tipo_referto As String
    Public Property codice_referto As String
    Public Property documento_xml As String
    Public Property documento_rtf As String
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property stato As String
    Public Property elenco As Integer
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    ''' <summary>
    ''' XmlIgnore keeps the last status code out of XML serialization; the value is only meaningful
    ''' right after a call.
    ''' </summary>
    <XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' Encodes both document fields in place. UpdateNet pairs each call with decode, because
    ''' calling code twice without decode would encode already-encoded text.
    ''' </summary>
    Sub code() Implements INetRecord.code
        documento_xml = mySec.code(documento_xml, False)
        documento_rtf = mySec.code(documento_rtf, False)
    End Sub
    ''' <summary>
    ''' Reverses code on the same two fields. Load_Record and UpdateNet call it so the properties
    ''' hold plain text between operations.
    ''' </summary>
    Sub decode() Implements INetRecord.decode
        documento_xml = mySec.decode(documento_xml, False)
        documento_rtf = mySec.decode(documento_rtf, False)
    End Sub
    ''' <summary>
    ''' A fresh rowguid lets Insert be called straight away. ultima_sincronizzazione starts at a
    ''' fixed early date, and rc stays "NF" until a read or write succeeds.
    ''' </summary>
    Public Sub New()
        rowguid = Guid.NewGuid()
        codice = Guid.Empty
        numero = 0
        elenco = 0
        documento_xml = ""
        documento_rtf = ""
        data_referto = Today
        codice_referto = ""
        tipo_referto = ""
        stato = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = CDate("01/01/1800")
        rc = "NF"
    End Sub
    ''' <summary>
    ''' Reads every row ordered by numero descending and returns the top value plus one; for
    ''' example, a highest numero of 41 gives 42. An empty table gives 1 and a failed query gives
    ''' -1. The result is only returned; the caller must assign it to numero.
    ''' </summary>
    Public Function NuovoNumero(ByRef DB As SQL) As Long
        Dim strsql As String
        Dim Dw As ELBERIA.myDataView = Nothing
        strsql = "SELECT * FROM seltaren_diabete ORDER by numero desc"
        rc = DB.getView(Dw, strsql, TableName)
        If rc <> "OK" Then
            Return -1
        End If
        If Dw.Count > 0 Then
            Dim NextNumero As Long = Dw.getIntegerValue(0, "numero")
            NextNumero = NextNumero + 1
            Return NextNumero
        Else
            Return 1
        End If
    End Function
    Public Function Insert(ByRef DB As SQL) As String
        ' Defaults to the current user only when empty, so a value set beforehand is kept.
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente()
        End If
        Dim strsql As String
        ' Only the key and the insertion stamp go into the INSERT; every other column is filled by
        ' the Update call below.
        strsql = "INSERT seltaren_diabete (rowguid,inserimento_data,inserimento_medico)" _
                    & " VALUES('{" & rowguid.ToString & "}'," _
                    & SQLDateTime(inserimento_data) & "," _
                    & SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        End If
        ' Update restamps aggiornamento_data and aggiornamento_medico, then writes the full row.
        ' If it fails, the row stays in the table with only the three inserted columns, and
        ' Update's rc is returned.
        rc = Update(DB)
        Return rc
    End Function
    ''' <summary>
    ''' Performs the same two-step write as Insert, but keeps inserimento_medico and both
    ''' aggiornamento stamps exactly as they are on the object.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strsql As String
        strsql = "INSERT seltaren_diabete (rowguid,inserimento_data,inserimento_medico)" _
                    & " VALUES('{" & rowguid.ToString & "}'," _
                    & SQLDateTime(inserimento_data) & "," _
                    & SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB, False)
        Return rc
    End Function
    ''' <summary>
    ''' Stamps the current time and user before the shared UPDATE path runs the statement.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente()
        rc = UpdateNet(DB, False)
        Return rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim strsql_sinc As String = ""
        ' With a networked archive, the documents are encoded before the SQL is built, so the
        ' encoded text is what gets written. ultima_sincronizzazione is set to now; otherwise that
        ' column is left untouched.
        If DB.Archivio_Rete <> "" Then
            code()
            strsql_sinc = ",ultima_sincronizzazione = " & SQLDateTime(Now)
        End If
        Dim strsql As String
        ' Rewrites every column except rowguid and ultima_sincronizzazione, and always clears
        ' token_postazione.
        strsql = "UPDATE seltaren_diabete set " _
        & "codice = " & SQLGuid(codice) _
        & ",documento_rtf = " & SQLString(documento_rtf, 0, True) _
        & ",documento_xml = " & SQLString(documento_xml, 0, True) _
        & ",stato = " & SQLString(stato, 0, True) _
        & ",data_referto = " & SQLDateTime(data_referto) _
        & ",numero = " & SQLInteger(numero) _
        & ",elenco = " & SQLInteger(elenco) _
        & ",codice_referto = " & SQLString(codice_referto, 0, True) _
        & ",tipo_referto = " & SQLString(tipo_referto, 0, True) _
        & ",inserimento_data = " & SQLDateTime(inserimento_data) _
        & ",inserimento_medico = " & SQLString(inserimento_medico, 0, True) _
        & ",aggiornamento_data = " & SQLDateTime(aggiornamento_data) _
        & ",aggiornamento_medico = " & SQLString(aggiornamento_medico, 0, True) _
    & ",token_postazione = ''" _
    & strsql_sinc _
            & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' Returns the statement without running it. With a networked archive the document fields
        ' are decoded first.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strsql & ";"
        End If
        rc = DB.ExecCommand(strsql)
        ' Decode runs whether or not ExecCommand succeeded, so the in-memory documents return to
        ' plain text even after a failed write.
        If DB.Archivio_Rete <> "" Then
            decode()
        End If
        Return rc
    End Function
    ''' <summary>
    ''' The stamped user and time are written to seltaren_cancellazioni, not to the deleted row. That
    ''' record is written only after the DELETE succeeds. If it fails, the row is already gone and
    ''' its rc is returned.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente()
        Dim strsql As String
        strsql = "DELETE FROM seltaren_diabete " _
            & " WHERE rowguid = '{" & rowguid.ToString & "}'"

        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        End If
        strsql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" _
                    & " VALUES(" & SQLString(TableName, 0, True) _
                    & "," & SQLGuid(rowguid) _
                    & "," & SQLDateTime(aggiornamento_data) _
                    & "," & SQLString(aggiornamento_medico, 0, True) _
                    & "," & SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        Return rc
    End Function
	Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
			Dim strsql As String
			strsql ="SELECT * FROM seltaren_diabete WHERE rowguid = '{" & _rowguid.ToString & "}'"
			
			rc = Read(strsql, DB)
		Return rc
		End Function
	
	''' <summary>
	''' Loads only the first row returned; an empty result sets rc to "NF" and leaves the properties
	''' unchanged.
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
	''' Copies row riga into the properties. Only an empty view is checked, so riga must already be
	''' a valid index. When the codice column is DBNull, codice keeps its current value.
	''' </summary>
	Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
		If Dw.Count > 0 Then
			rowguid = Dw.Item(riga).Item("rowguid")
                If Not IsDBNull(Dw.Item(riga).Item("codice")) Then
                    codice = Dw.Item(riga).Item("codice")
                End If
			
				numero = Dw.getIntegerValue(riga,"numero")
				elenco = Dw.getIntegerValue(riga,"elenco")
				documento_rtf = Dw.getStringValue(riga,"documento_rtf", True)
				documento_xml = Dw.getStringValue(riga,"documento_xml", True)
				stato = Dw.getStringValue(riga,"stato", True)
				data_referto = Dw.getDateTimeValue(riga,"data_referto")
				codice_referto = Dw.getStringValue(riga,"codice_referto", True)
				tipo_referto = Dw.getStringValue(riga,"tipo_referto", True)
				inserimento_data = Dw.getDateTimeValue(riga,"inserimento_data")
				aggiornamento_data = Dw.getDateTimeValue(riga,"aggiornamento_data")
				inserimento_medico = Dw.getStringValue(riga,"inserimento_medico", True)
				aggiornamento_medico = Dw.getStringValue(riga,"aggiornamento_medico", True)
				ultima_sincronizzazione = Dw.getDateTimeValue(riga,"ultima_sincronizzazione")
			' Rows in a networked archive hold encoded documents, so they are decoded here to keep
			' the properties in plain text.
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
    ''' Makes a shallow copy: strings, Guids and dates are copied by value or are immutable, while
    ''' mySec is shared with the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Adapter for INetRecord.InsertNet, following the InsertNet path that keeps the existing
    ''' stamps.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function
    ''' <summary>
    ''' Adapter for INetRecord.UpdateNet; it always executes the statement instead of returning the
    ''' script.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function
End Class

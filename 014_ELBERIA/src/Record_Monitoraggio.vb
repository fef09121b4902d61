' Maps one row of seltaren_monitoraggio: a patient guid (codice), a date, eight text value fields
' and insertion/update audit fields. Writes go through UpdateNet, which builds a single UPDATE for
' every data column. Insert and InsertNet first create the row with only its key and insertion
' audit, then fill it through the update path. When DB.Archivio_Rete is non-empty, the eight value
' fields are encoded with Security just before the statement is built and decoded right after, and
' Load_Record decodes after reading, so the object normally holds plain text.
' getValoriMonitoraggio is a shared query returning the dated values of one field for a patient.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Public Class Record_Monitoraggio
    Inherits SerializableData
    Implements INetRecord

    Public Const TableName As String = "seltaren_monitoraggio"
    ''' <summary>
    ''' Exposed only through INetRecord.TableName; the SQL-building methods use the TableName
    ''' constant directly.
    ''' </summary>
    Private _myTableName As String = TableName

#Region "*** PROPERTIES DECLARATION ***"
	Property rowguid As Guid Implements INetRecord.rowguid
	Property codice As Guid
	Property data As Date
	Property massima As String
	Property minima As String
	Property primo As String
	Property secondo As String
	Property terzo As String
	Property quarto As String
	Property quinto As String
	Property sesto As String
	Property inserimento_data As Date Implements INetRecord.inserimento_data
	Property inserimento_medico As String Implements INetRecord.inserimento_medico
	Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
	Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
	Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
	Property PaS As String
    Private ReadOnly Property INetRecord_TableName As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    ''' <summary>
    ''' Result string of the last operation: "OK", "NF" when no row was found, or whatever
    ''' ExecCommand or getView returned. XmlIgnore keeps it out of XML serialization.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' Created in the constructor and required by code and decode. Because clone uses
    ''' MemberwiseClone, a clone shares this instance.
    ''' </summary>
    Private mySec As Security


    ''' <summary>
    ''' Replaces the eight value fields in place with their encoded form. Calling it twice without
    ''' decode in between encodes twice, which is why UpdateNet always pairs it with decode.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        massima = mySec.code(massima, False)
        minima = mySec.code(minima, False)
        primo = mySec.code(primo, False)
        secondo = mySec.code(secondo, False)
        terzo = mySec.code(terzo, False)
        quarto = mySec.code(quarto, False)
        quinto = mySec.code(quinto, False)
        sesto = mySec.code(sesto, False)


    End Sub


    ''' <summary>
    ''' Inverse of code over the same eight fields. Used after statement building in UpdateNet and
    ''' after reading in Load_Record.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        massima = mySec.decode(massima, False)
        minima = mySec.decode(minima, False)
        primo = mySec.decode(primo, False)
        secondo = mySec.decode(secondo, False)
        terzo = mySec.decode(terzo, False)
        quarto = mySec.decode(quarto, False)
        quinto = mySec.decode(quinto, False)
        sesto = mySec.decode(sesto, False)


    End Sub
#End Region

#Region "Inizializzazione Record"
    ''' <summary>
    ''' Defaults give a new record a fresh rowguid, no patient (Guid.Empty), today's date, empty
    ''' values and PaS "S".
    ''' </summary>
    Sub New()
        mySec = New Security
        rowguid = System.Guid.NewGuid
        codice = System.Guid.Empty
        data = Today
        massima = ""
        minima = ""
        primo = ""
        secondo = ""
        terzo = ""
        quarto = ""
        quinto = ""
        sesto = ""
        PaS = "S"
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ' Option Strict Off lets this string be converted to a Date implicitly at run time.
        ultima_sincronizzazione = "01/01/1800"

        ' Stays "NF" until a read or write sets it.
        rc = "NF"

    End Sub
#End Region

#Region "Insert"
    ''' <summary>
    ''' Runs in two steps. The INSERT stores only rowguid and the insertion audit, then Update
    ''' writes all other columns and stamps the update audit. If the INSERT fails, its rc is
    ''' returned without logging. Otherwise the log line records the INSERT text together with the
    ''' rc of the update.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' An empty insertion user is filled from the current user of the connection. A value
        ' already set, such as one loaded from another archive, is kept.
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim str_sql As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
                                "'{" & rowguid.ToString & "}'," & _
                                ValidateData.SQLDateTime(inserimento_data) & "," & _
                                ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(str_sql)
        If rc <> "OK" Then
            Return rc
        End If
        rc = Update(DB, loggable:=loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, str_sql, rc, loggable, [Global].GB.log_inserts, [Global].GB.log_inserts_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' invia l'insert alla rete
    ''' </summary>
    ''' <param name="DB"></param>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' Same two steps as Insert, but it keeps inserimento_medico and the update audit exactly
        ' as they are and calls UpdateNet directly. A record can therefore be written with its
        ' existing audit values.
        Dim str_sql As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
                                "'{" & rowguid.ToString & "}'," & _
                                ValidateData.SQLDateTime(inserimento_data) & "," & _
                                ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(str_sql)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB, loggable:=loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, str_sql, rc, loggable, [Global].GB.log_inserts, [Global].GB.log_inserts_file, DB)
        Return rc
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Stamps the update audit with the current time and user, then delegates the write to
    ''' UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, loggable:=loggable)
        Return rc
    End Function
	''' <summary>
	''' Builds one UPDATE keyed on rowguid that sets codice, data, the eight values, both audit
	''' pairs and PaS, and always clears token_postazione. With return_script True, the statement
	''' text plus ";" is returned without being executed or logged.
	''' </summary>
	Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
		Dim sup1 As String = ""
		' On a network archive, the values are encoded before being put in the SQL.
		' ultima_sincronizzazione is set to now only in this case; otherwise that column is left
		' untouched.
		If DB.Archivio_Rete <> "" Then
			code()
			sup1 = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
		End If
		Dim str_sql As String = ("UPDATE " & TableName & " set " & "codice = " & ValidateData.SQLGuid(codice) & "," & "data = " & ValidateData.SQLDateTime(data) & "," & "massima = " & ValidateData.SQLString(massima, 0, True) & "," & "minima = " & ValidateData.SQLString(minima, 0, True) & "," & "primo = " & ValidateData.SQLString(primo, 0, True) & "," & "secondo = " & ValidateData.SQLString(secondo, 0, True) & "," & "terzo = " & ValidateData.SQLString(terzo, 0, True) & "," & "quarto = " & ValidateData.SQLString(quarto, 0, True) & "," & "quinto = " & ValidateData.SQLString(quinto, 0, True) & "," & "sesto = " & ValidateData.SQLString(sesto, 0, True) & "," & "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," & "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," & "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & "PaS = " & ValidateData.SQLString(PaS, 0, True) & "," & "token_postazione = ''" & sup1 & " WHERE rowguid = '{" & rowguid.ToString & "}'")
		If return_script = True Then
			If DB.Archivio_Rete <> "" Then
				' Decoding here, as in the other branch, leaves the object in plain text after the
				' script is returned.
				decode()
			End If
			Return str_sql & ";"
		Else
			' rc is the result of the UPDATE itself. Decoding follows whether or not it succeeded.
			rc = DB.ExecCommand(str_sql)
			If DB.Archivio_Rete <> "" Then
				decode()
			End If
            log_line.scrivi_log(aggiornamento_data, TableName, rowguid, str_sql, rc, loggable, [Global].GB.log_updates, [Global].GB.log_updates_file, DB)
			Return rc
		End If
	End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' The interface entry point always logs. The tipo_canc value is stored as given in
    ''' seltaren_cancellazioni.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        ' Forwards to the three-argument overload with logging enabled.
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' The update audit is stamped even though the row is removed, because those values become the
    ''' insertion data of the seltaren_cancellazioni row. The DELETE is logged whatever its outcome.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim str_sql As String = "DELETE FROM " & TableName & "  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(str_sql)
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, str_sql, rc, loggable, [Global].GB.log_deletes, [Global].GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        End If
        ' A row is recorded in seltaren_cancellazioni only after the DELETE returned "OK". The returned
        ' rc is that of this second insert.
        str_sql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & _
                  ValidateData.SQLString(TableName, 0, True) & "," & _
                  ValidateData.SQLGuid(rowguid) & "," & _
                  ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                  ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                  ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(str_sql)

        Return rc
    End Function
#End Region

#Region "ReadByGuid"
    ''' <summary>
    ''' rc is "OK" when the row was found and loaded, "NF" when the query returned no rows, or the
    ''' getView error.
    ''' </summary>
    Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim str_SQL As String = "SELECT * FROM " & TableName & " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(str_SQL, DB)
        Return rc

    End Function
#End Region


#Region "Read"
    ''' <summary>
    ''' A failed getView returns its rc unchanged. When several rows match, only row 0 is loaded.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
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
    ''' riga selects the row to copy. A NULL codice leaves the current value, which is Guid.Empty on
    ''' a new record. rowguid is cast without a NULL check. Decoding happens only after all fields
    ''' are assigned. Returns "NF" for an empty view and does not check riga against Count.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = CType(Dw(riga)("rowguid"), Guid)
            If Not IsDBNull(Dw(riga)("codice")) Then
                codice = CType(Dw(riga)("codice"), Guid)
            End If
            data = Dw.getDateTimeValue(riga, "data")
            massima = Dw.getStringValue(riga, "massima", True)
            minima = Dw.getStringValue(riga, "minima", True)
            primo = Dw.getStringValue(riga, "primo", True)
            secondo = Dw.getStringValue(riga, "secondo", True)
            terzo = Dw.getStringValue(riga, "terzo", True)
            quarto = Dw.getStringValue(riga, "quarto", True)
            quinto = Dw.getStringValue(riga, "quinto", True)
            sesto = Dw.getStringValue(riga, "sesto", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            PaS = Dw.getStringValue(riga, "PaS", True)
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
    ''' Creates a separate record for each row and keys it by rowguid. A list passed in non-empty is
    ''' appended to, not cleared. Dictionary.Add throws on a rowguid already present. With zero rows
    ''' and a Nothing list, recordList stays Nothing.
    ''' </summary>
    Shared Sub Load_Records(ByVal Dw As myDataView, ByRef recordList As Dictionary(Of Guid, Record_Monitoraggio), ByRef DB As SQL)
        Dim i As Integer
        ' This condition uses And, not AndAlso, so both sides are always evaluated.
        If Dw.Count > 0 And recordList Is Nothing Then
            recordList = New Dictionary(Of Guid, Record_Monitoraggio)
        End If
        For i = 0 To Dw.Count - 1
            Dim myRecord As New Record_Monitoraggio
            myRecord.Load_Record(Dw, DB, i)
            recordList.Add(myRecord.rowguid, myRecord)
        Next
    End Sub


#End Region

#Region "Generic Functions"

    ''' <summary>
    ''' Torna la lista dei valori per il parametro monitorato
    ''' come lista di KeyValuePair in cui Key = rowguid del record e 
    ''' Value è un oggetto KeyValuePair che contiene Key = data valore e Value = valore
    ''' </summary>
    ''' <param name="guid_paziente">Identificativo del paziente</param>
    ''' <param name="campoParametro">Campo del parametro monitorato</param>
    ''' <param name="db">Eemento SQL per interrogare il database</param>
    ''' <param name="orderBy">Criterio di ordinamento risultati (data DESC)</param>
    ''' <returns>Lista di valori in Dictionary(Of Guid, KeyValuePair(Of Date,String))</returns>
    Public Shared Function getValoriMonitoraggio(ByVal guid_paziente As Guid, ByVal campoParametro As String, ByVal db As SQL, Optional ByVal orderBY As String = "data DESC") As Dictionary(Of Guid, KeyValuePair(Of Date, String))
        ' campoParametro must be a column name of the table, and orderBY a valid ORDER BY
        ' expression. Both are placed in the SQL text as given. COALESCE drops rows whose field is
        ' NULL or empty, and the test applies to the stored, possibly encoded, text.
        Dim str_sql As String = String.Format("SELECT rowguid, {0}, data FROM seltaren_monitoraggio " +
                            "WHERE codice = {1} AND COALESCE({0},'') <> '' ORDER BY {2}", campoParametro, ValidateData.SQLGuid(guid_paziente), orderBY)
        ' Stays Nothing when getView fails. An empty dictionary means the query succeeded with no
        ' matching rows.
        Dim ret As Dictionary(Of Guid, KeyValuePair(Of Date, String)) = Nothing
        Dim dw As New myDataView
        Dim rc As String = db.getView(dw, str_sql, "seltaren_monitoraggi")
        If rc = "OK" Then
            ret = New Dictionary(Of Guid, KeyValuePair(Of Date, String))
            Dim sec As New Security
            For ii As Integer = 0 To dw.Count - 1
                Dim valore As String = dw.getStringValue(ii, campoParametro, True)
                If db.Archivio_Rete <> "" Then
                    valore = sec.decode(valore, False)
                End If
                ' Indexer assignment overwrites instead of throwing on a repeated rowguid. For
                ' example, a row with data D and value "x" becomes the entry rowguid → (D, "x").
                ret(dw.getGuidValue(ii, "rowguid")) = New KeyValuePair(Of Date, String)(dw.getDateTimeValue(ii, "data"), valore)
            Next
        End If
        Return ret
    End Function

	''' <summary>
	''' Shallow copy: strings and dates are values here, but mySec is shared with the original.
	''' </summary>
	Public Function clone() As Object Implements INetRecord.clone
		Return MemberwiseClone()
	End Function

    ''' <summary>
    ''' Interface form; writes with logging enabled.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface form; executes the statement (no script) with logging enabled.
    ''' </summary>
    Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
#End Region

End Class

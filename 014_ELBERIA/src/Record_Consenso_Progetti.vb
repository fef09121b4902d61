' Maps one row of the seltaren_consenso_progetti table to an in-memory record and carries out its
' insert, update, delete and read. Insert writes only the key and insertion audit columns, then
' relies on Update or UpdateNet to fill every other column with one full UPDATE. ReadByGuid goes
' through Read into Load_Record, which copies a view row into the properties. Every database
' method stores its status string in rc and returns it: "OK" means success, "NF" means no row, and
' anything else comes back from the SQL layer.
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.ComponentModel
Public Class Record_Consenso_Progetti
    Inherits SerializableData
    Implements INetRecord
	'colonne 
	Public Property rowguid As Guid Implements INetRecord.rowguid
	Public Property paziente As String
	Public Property data_nascita As Date
	Public Property medico As String
	''' <summary>
	''' Each pdta_ text column is paired with a matching _data date column, and both are written and
	''' read together in UpdateNet and Load_Record.
	''' </summary>
	Public Property pdta_card As String
	Public Property pdta_card_data As Date
	Public Property pdta_CCM As String
	Public Property pdta_CCM_data As Date
	Public Property pdta_H24 As String
	Public Property pdta_H24_data As Date
	Public Property pdta_scompenso As String
	Public Property pdta_scompenso_data As Date
	Public Property pdta_cancellato As String
	Public Property pdta_cancellato_data As Date
	Public Property pdta_BPCO As String
	Public Property pdta_BPCO_data As Date
	Public Property pdta_dolore As String
	Public Property pdta_dolore_data As Date
	Public Property pdta_diabete As String
	Public Property pdta_diabete_data As Date
	Public Property inserimento_data As Date Implements INetRecord.inserimento_data
	Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
	Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
	Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
	Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione


	''' <summary>
	''' TableName is used for logging and for the deletion record, but the SQL text below spells the
	''' table name out literally, so a rename must change both.
	''' </summary>
	Public Const TableName As String = "seltaren_consenso_progetti"
	  
	''' <summary>
	''' The interface reads the table name through this instance field, which starts out equal to
	''' the constant.
	''' </summary>
	Private ReadOnly Property _TableName() As String Implements INetRecord.TableName
		Get
			Return _myTableName
		End Get
	End Property

	Dim _myTableName As String = TableName


	''' <summary>
	''' rc is left out of XML serialization, so it is only the status of the last call on this
	''' instance.
	''' </summary>
	<XmlIgnore()> _
	Public Property rc As String Implements INetRecord.rc

	Public Sub code() Implements INetRecord.code


	End Sub

	Public Sub decode() Implements INetRecord.decode

	End Sub

	''' <summary>
	''' Every pdta_ flag starts as "N" and every date starts as 1/1/1800, so a fresh record can be
	''' written by UpdateNet without unset Date values. rc starts as "NF" until a load or write
	''' succeeds.
	''' </summary>
	Public Sub New()
		pdta_card = "N"
		pdta_card_data = #1/1/1800#
		pdta_CCM = "N"
		pdta_CCM_data = #1/1/1800#
		pdta_H24 = "N"
		pdta_H24_data = #1/1/1800#
		pdta_scompenso = "N"
		pdta_scompenso_data = #1/1/1800#
		pdta_cancellato = "N"
		pdta_cancellato_data = #1/1/1800#
		pdta_BPCO = "N"
		pdta_BPCO_data = #1/1/1800#
		pdta_dolore = "N"
		pdta_dolore_data = #1/1/1800#
		pdta_diabete = "N"
		pdta_diabete_data = #1/1/1800#
		rc = "NF"

		inserimento_medico = ""
		aggiornamento_medico = ""
		inserimento_data = Now
		aggiornamento_data = Now
		ultima_sincronizzazione = CDate("01/01/1800")

	End Sub

	''' <summary>
	''' Only id_assistito is read from recAna, and it becomes this record's rowguid key.
	''' </summary>
	Public Sub New(ByRef recAna As Record_Assistito_Anagrafica)
		Me.New()
		Me.rowguid = recAna.id_assistito
	End Sub

	''' <summary>
	''' When no inserting user is set, the current user from DB is used. A failed INSERT returns at
	''' once, with no update and no log entry.
	''' </summary>
	Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
		If inserimento_medico = "" Then
			inserimento_medico = DB.CodiceFiscaleUtente
		End If
		Dim strSQL As String = "INSERT seltaren_consenso_progetti " &
						"(rowguid,inserimento_data,inserimento_medico) " &
						"VALUES ('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"

		rc = DB.ExecCommand(strSQL)
		If rc <> "OK" Then
			Return rc
		End If
		' Update overwrites rc, so the logged and returned status is the UPDATE's result, not the
		' INSERT's.
		rc = Me.Update(DB, loggable)
		scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
		Return rc
	End Function


	''' <summary>
	''' Unlike Insert, this keeps inserimento_medico as it is and calls UpdateNet directly, so the
	''' aggiornamento fields already held are written unchanged.
	''' </summary>
	Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
		Dim strSQL As String = "INSERT seltaren_consenso_progetti (rowguid,inserimento_data,inserimento_medico) VALUES ('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
		rc = DB.ExecCommand(strSQL)
		If rc <> "OK" Then
			Return rc
		End If
		rc = Me.UpdateNet(DB, False, loggable)
		scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
		Return rc
	End Function

	''' <summary>
	''' Stamps the update time and the current user before delegating, so every local save records
	''' who changed the row.
	''' </summary>
	Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
		aggiornamento_data = Now
		aggiornamento_medico = DB.CodiceFiscaleUtente
		rc = UpdateNet(DB, False, loggable)
		Return rc

	End Function


	''' <summary>
	''' Writes every column from the in-memory values and always resets token_postazione to an empty
	''' string.
	''' </summary>
	Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
		Dim nl As String = ""
		' ultima_sincronizzazione gets the current time only when DB.Archivio_Rete is non-empty.
		' When it is "", the clause is omitted and the stored column keeps its old value, whatever
		' the in-memory property holds.
		If DB.Archivio_Rete <> "" Then
			nl = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
		End If
		Dim strSQL As String
		strSQL = "UPDATE seltaren_consenso_progetti " &
					"set paziente = " + ValidateData.SQLString(paziente, 0, True) + "," &
					"data_nascita = " + ValidateData.SQLDateTime(data_nascita) + "," &
					"medico = " + ValidateData.SQLString(medico, 0, True) + "," &
					"pdta_card = " + ValidateData.SQLString(pdta_card, 0, True) + "," &
					"pdta_card_data = " + ValidateData.SQLDateTime(pdta_card_data) + "," &
					"pdta_H24 = " + ValidateData.SQLString(pdta_H24, 0, True) + "," &
					"pdta_H24_data = " + ValidateData.SQLDateTime(pdta_H24_data) + "," &
					"pdta_CCM = " + ValidateData.SQLString(pdta_CCM, 0, True) + "," &
					"pdta_CCM_data = " + ValidateData.SQLDateTime(pdta_CCM_data) + "," &
					"pdta_scompenso = " + ValidateData.SQLString(pdta_scompenso, 0, True) + "," &
					"pdta_scompenso_data = " + ValidateData.SQLDateTime(pdta_scompenso_data) + "," &
					"pdta_cancellato = " + ValidateData.SQLString(pdta_cancellato, 0, True) + "," &
					"pdta_cancellato_data = " + ValidateData.SQLDateTime(pdta_cancellato_data) + "," &
					"pdta_BPCO = " + ValidateData.SQLString(pdta_BPCO, 0, True) + "," &
					"pdta_BPCO_data = " + ValidateData.SQLDateTime(pdta_BPCO_data) + "," &
					"pdta_dolore = " + ValidateData.SQLString(pdta_dolore, 0, True) + "," &
					"pdta_dolore_data = " + ValidateData.SQLDateTime(pdta_dolore_data) + "," &
					"pdta_diabete = " + ValidateData.SQLString(pdta_diabete, 0, True) + "," &
					"pdta_diabete_data = " + ValidateData.SQLDateTime(pdta_diabete_data) + "," &
					"inserimento_data = " + ValidateData.SQLDateTime(inserimento_data) + "," &
					"inserimento_medico = " + ValidateData.SQLString(inserimento_medico, 0, True) + "," &
					"aggiornamento_data = " + ValidateData.SQLDateTime(aggiornamento_data) + "," &
					"aggiornamento_medico = " + ValidateData.SQLString(aggiornamento_medico, 0, True) + "," &
					"token_postazione = '' " &
					nl &
					"WHERE rowguid = '{" & rowguid.ToString & "}'"
		' In script mode the statement is returned with a trailing ";" and nothing is executed or
		' logged.
		If return_script Then
			Return strSQL & ";"
		End If
		rc = DB.ExecCommand(strSQL)
		Call scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
		Return rc
	End Function

	''' <summary>
	''' The interface overload forwards with logging on. Its default tipo_canc is "AUT".
	''' </summary>
	Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
		Return Delete(DB, tipo_canc, True)
	End Function


	''' <summary>
	''' The update time and user are stamped only to fill the deletion record. The deleted row
	''' itself is never updated with them.
	''' </summary>
	Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
		aggiornamento_data = Now
		aggiornamento_medico = DB.CodiceFiscaleUtente
		Dim strSQL As String = "DELETE FROM seltaren_consenso_progetti " &
							" WHERE rowguid = '{" & rowguid.ToString & "}'"

		rc = DB.ExecCommand(strSQL)
		' The delete is logged whatever its outcome. The row in seltaren_cancellazioni is written
		' only after an "OK", and its result becomes the final return value.
		scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
		If rc <> "OK" Then
			Return rc
		End If

		strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " &
						"VALUES (" &
						ValidateData.SQLString(TableName, 0, True) & "," &
						ValidateData.SQLGuid(rowguid) & "," &
						ValidateData.SQLDateTime(aggiornamento_data) & "," &
						ValidateData.SQLString(aggiornamento_medico, 0, True) & "," &
						ValidateData.SQLString(tipo_canc, 0, True) &
						")"
		rc = DB.ExecCommand(strSQL)
		Return rc


	End Function

	''' <summary>
	''' The guid is wrapped in braces in the WHERE clause, the same way the insert and update
	''' statements write it.
	''' </summary>
	Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
		Dim strSQL As String = "SELECT * FROM seltaren_consenso_progetti WHERE rowguid = '{" & _rowguid.ToString & "}'"
		rc = [Read](strSQL, DB)
		Return rc

	End Function
	''' <summary>
	''' An error from getView is returned unchanged. Otherwise only the first row is loaded, or rc
	''' is "NF" when the query finds nothing.
	''' </summary>
	Private Function [Read](ByVal strSQL As String, ByRef DB As SQL) As String

		Dim Dw As myDataView = Nothing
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
	''' riga selects which row of the view to copy. An empty view leaves every property untouched
	''' and returns "NF".
	''' </summary>
	Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
		If Dw.Count > 0 Then
			rowguid = Dw.getGuidValue(riga, "rowguid")
			paziente = Dw.getStringValue(riga, "paziente", True)
			data_nascita = Dw.getDateTimeValue(riga, "data_nascita")
			medico = Dw.getStringValue(riga, "medico", True)
			pdta_card = Dw.getStringValue(riga, "pdta_card", True)
			pdta_card_data = Dw.getDateTimeValue(riga, "pdta_card_data")
			pdta_H24 = Dw.getStringValue(riga, "pdta_H24", True)
			pdta_H24_data = Dw.getDateTimeValue(riga, "pdta_H24_data")
			pdta_CCM = Dw.getStringValue(riga, "pdta_CCM", True)
			pdta_CCM_data = Dw.getDateTimeValue(riga, "pdta_CCM_data")
			pdta_scompenso = Dw.getStringValue(riga, "pdta_scompenso", True)
			pdta_scompenso_data = Dw.getDateTimeValue(riga, "pdta_scompenso_data")
			pdta_cancellato = Dw.getStringValue(riga, "pdta_cancellato", True)
			pdta_cancellato_data = Dw.getDateTimeValue(riga, "pdta_cancellato_data")
			pdta_BPCO = Dw.getStringValue(riga, "pdta_BPCO", True)
			pdta_BPCO_data = Dw.getDateTimeValue(riga, "pdta_BPCO_data")
			pdta_dolore = Dw.getStringValue(riga, "pdta_dolore", True)
			pdta_dolore_data = Dw.getDateTimeValue(riga, "pdta_dolore_data")
			pdta_diabete = Dw.getStringValue(riga, "pdta_diabete", True)
			pdta_diabete_data = Dw.getDateTimeValue(riga, "pdta_diabete_data")
			inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
			aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
			inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
			aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
			' ultima_sincronizzazione is read back here, but UpdateNet never writes the in-memory
			' value, only the current time.
			ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

			rc = "OK"
		Else

			rc = "NF"
		End If
		Return rc

	End Function

	''' <summary>
	''' MemberwiseClone makes a shallow copy. Since the properties are strings, Guid and Date,
	''' changing the copy's properties does not change the original.
	''' </summary>
	Public Function clone() As Object Implements INetRecord.clone
		Return Me.MemberwiseClone
	End Function

	''' <summary>
	''' The interface version always logs.
	''' </summary>
	Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
		Return Me.InsertNet(DB, True)
	End Function

	''' <summary>
	''' The interface version always executes the statement instead of returning it, and always
	''' logs.
	''' </summary>
	Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
		Return Me.UpdateNet(DB, False, True)
	End Function

End Class

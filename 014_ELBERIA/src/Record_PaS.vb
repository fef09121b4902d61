''' <summary>
''' Holds one row of the seltaren_pas table and moves it to and from the database through the SQL
''' object. The row is keyed by guid and carries an activation flag, a version, status strings,
''' dates, a set of "no_" flags, section flags and audit fields. The constructor sets defaults.
''' Insert writes only the key and the insertion audit columns, then relies on a single UPDATE by
''' rowguid to fill every other column. The Net variants keep the audit values already on the object
''' instead of stamping the current user and time. Reads go from ReadByGuid to Read to Load_Record,
''' and each operation leaves its result code in rc.
''' </summary>
Public Class Record_PaS
    Inherits SerializableData
    Implements INetRecord
   
	'Campi tabella e proprietà --------------
	Public Property rowguid As Guid Implements INetRecord.rowguid
	Public Property attiva_pas As Boolean
	Public Property versione As Integer
	Public Property last_ID As String
	Public Property stato As String
	Property data As DateTime
	Property data_invio As DateTime
    Property no_anamnesi As Boolean
    Property no_problemi As Boolean
    Property no_allergie As Boolean
    Property no_segni_vitali As Boolean
    Property no_terapia_abituale As Boolean
    Property no_esami_abituali As Boolean
    Property no_esami_prescritti As Boolean
    Public vital_signs As Boolean
    Public alerts As Boolean
    Public social_history As Boolean
    Public family_history As Boolean
    Public medications As Boolean
    Public medical_equipment As Boolean
    Public functional_status As Boolean
    Public problems As Boolean
    Public procedures As Boolean
    Public plan_of_care As Boolean
    Public results As Boolean
    Public encounters As Boolean
    Public immunizations As Boolean
    ''' <summary>
    ''' Every generated statement and every log call uses this name; _myTableName holds a copy so
    ''' the interface property returns the same value.
    ''' </summary>
    Public Const TableName As String = "seltaren_pas"
    Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
	Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
	Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
	Property token_postazione As String
	'------------------------------------------------
	Private _myTableName As String = TableName
	Private ReadOnly Property INetRecord_TableName As String Implements INetRecord.TableName
		Get
			Return _myTableName
		End Get
	End Property

	''' <summary>
	''' Keeping rc out of XML serialization means the result code of the last database call is not
	''' saved with the record data.
	''' </summary>
	<Xml.Serialization.XmlIgnore> _
	Property rc As String Implements INetRecord.rc
	Public Sub code() Implements INetRecord.code
	End Sub
	Public Sub decode() Implements INetRecord.decode
	End Sub

	Private Function chr2bool(ByVal chr As Char) As Boolean
		If chr.ToString = "1" Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Defaults: data is today, attiva_pas is True and every other flag is False. Both audit
	''' doctors are empty, so Insert will fill inserimento_medico. rc starts as "NF" until a read or
	''' write sets it. versione, last_ID, stato and data_invio keep their type defaults.
	''' </summary>
	Sub New()
		data = Today
		attiva_pas = True
		no_anamnesi = False
		no_problemi = False
		no_allergie = False
		no_segni_vitali = False
		no_terapia_abituale = False
		no_esami_abituali = False
		no_esami_prescritti = False
		vital_signs = False
		alerts = False
		social_history = False
		family_history = False
		medications = False
		medical_equipment = False
		functional_status = False
		problems = False
		procedures = False
		plan_of_care = False
		results = False
		encounters = False
		immunizations = False
        inserimento_medico = ""
        aggiornamento_medico = ""

        inserimento_data = Now
        aggiornamento_data = Now
        ' ultima_sincronizzazione starts at a fixed early date. UpdateNet writes the column only
        ' when a network archive is set, and Load_Record reads it back from the row.
        ultima_sincronizzazione = CDate("01/01/1800")
		rc = "NF"
	End Sub

	''' <summary>
	''' MyClass.New runs the parameterless constructor first, so all defaults are in place before
	''' the key is assigned.
	''' </summary>
	Sub New(ByVal rowguidPaz As Guid)
		MyClass.New()
		rowguid = rowguidPaz
	End Sub

	''' <summary>
	''' The insert has two steps: the row is created with only rowguid and the insertion audit
	''' columns, and on "OK" Update writes the remaining columns and stamps the update audit fields.
	''' If the INSERT fails, its code is returned and neither Update nor the insert log runs. After
	''' a successful INSERT the returned code is Update's, so the row can exist even when a failure
	''' is reported.
	''' </summary>
	Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' Only an empty inserimento_medico is replaced by the current user's code, so a value the
        ' caller set beforehand is kept.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
		Dim comm As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES" & _
			"('{" & rowguid.ToString & "}'," & _
			ValidateData.SQLDateTime(inserimento_data) & "," &
            ValidateData.SQLString(inserimento_medico,,True) & ")"
		rc = DB.ExecCommand(comm)
		If rc = "OK" Then
            rc = Update(DB, loggable)
            log_line.scrivi_log(CStr(inserimento_data), TableName, rowguid, comm, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        Else
			Return rc
		End If
	End Function

    ''' <summary>
    ''' Follows the same two steps as Insert, but uses inserimento_medico as it stands and calls
    ''' UpdateNet directly. As a result, aggiornamento_data and aggiornamento_medico keep the values
    ''' already on the object rather than the current time and user.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim comm As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES" & _
            "('{" & rowguid.ToString & "}'," & _
            ValidateData.SQLDateTime(inserimento_data) & "," &
            ValidateData.SQLString(inserimento_medico, , True) & ")"
        rc = DB.ExecCommand(comm)
        If rc = "OK" Then
            rc = UpdateNet(DB, False, loggable)
            log_line.scrivi_log(CStr(inserimento_data), TableName, rowguid, comm, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        Else
            Return rc
        End If
    End Function

	''' <summary>
	''' Stamps the current time and user into the update audit fields before UpdateNet writes them
	''' together with every other column.
	''' </summary>
	Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
		aggiornamento_data = Now
		aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function

    ''' <summary>
    ''' Builds one UPDATE keyed by rowguid that writes every stored column from the object,
    ''' including the insertion audit fields, and sets token_postazione to an empty string. With
    ''' return_script True, the statement is returned with a trailing semicolon and is neither
    ''' executed nor logged, and rc is left unchanged.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim oldUpdSinc As String = ""
        ' The sync column is set to the current time only when DB.Archivio_Rete is non-empty;
        ' otherwise the row's ultima_sincronizzazione is not touched. oldUpdSinc carries its own
        ' leading comma so it can follow the token_postazione assignment directly.
        If DB.Archivio_Rete <> "" Then
            oldUpdSinc = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim comm As String = "UPDATE " & TableName & " set " &
            "attiva_pas = " & ValidateData.SqlBool(attiva_pas) & "," &
            "versione = " & ValidateData.SQLString(CStr(versione)) & "," &
            "last_ID = " & ValidateData.SQLString(last_ID) & "," &
            "stato = " & ValidateData.SQLString(stato) & "," &
            "data = " & ValidateData.SQLDateTime(data) & "," &
            "data_invio = " & ValidateData.SQLDateTime(data_invio) & "," &
            "no_anamnesi = " & ValidateData.SqlBool(no_anamnesi) & "," &
            "no_problemi = " & ValidateData.SqlBool(no_problemi) & "," &
            "no_allergie = " & ValidateData.SqlBool(no_allergie) & "," &
            "no_segni_vitali = " & ValidateData.SqlBool(no_segni_vitali) & "," &
            "no_terapia_abituale = " & ValidateData.SqlBool(no_terapia_abituale) & "," &
            "no_esami_abituali = " & ValidateData.SqlBool(no_esami_abituali) & "," &
            "no_esami_prescritti = " & ValidateData.SqlBool(no_esami_prescritti) & "," &
            "vital_signs = " & ValidateData.SqlBool(vital_signs) & "," &
            "alerts = " & ValidateData.SqlBool(alerts) & "," &
            "social_history = " & ValidateData.SqlBool(social_history) & "," &
            "family_history = " & ValidateData.SqlBool(family_history) & "," &
            "medications = " & ValidateData.SqlBool(medications) & "," &
            "medical_equipment = " & ValidateData.SqlBool(medical_equipment) & "," &
            "functional_status = " & ValidateData.SqlBool(functional_status) & "," &
            "problems = " & ValidateData.SqlBool(problems) & "," &
            "procedures = " & ValidateData.SqlBool(procedures) & "," &
            "plan_of_care = " & ValidateData.SqlBool(plan_of_care) & "," &
            "results = " & ValidateData.SqlBool(results) & "," &
            "encounters = " & ValidateData.SqlBool(encounters) & "," &
            "immunizations = " & ValidateData.SqlBool(immunizations) & "," &
            "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," &
            "inserimento_medico = " & ValidateData.SQLString(inserimento_medico,, True) & "," &
            "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," &
            "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico,, True) & "," &
            "token_postazione = ''" & " " &
            oldUpdSinc &
            "WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script = True Then Return comm & ";"
        rc = DB.ExecCommand(comm)
        ' The update is logged with whatever code ExecCommand returned, including failures.
        log_line.scrivi_log(CStr(aggiornamento_data), TableName, rowguid, comm, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Interface entry point; it forwards to the overload below with loggable True, and tipo_canc
    ''' defaults to "AUT".
    ''' </summary>
    Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' The audit stamps land on the object before the DELETE runs and stay there even if it fails.
    ''' On success they supply the date and user of the seltaren_cancellazioni row.
    ''' </summary>
    Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
		aggiornamento_data = Now
		aggiornamento_medico = DB.CodiceFiscaleUtente
		Dim comm As String = "DELETE FROM " & TableName & " " & " WHERE rowguid = '{" & rowguid.ToString & "}'"
		rc = DB.ExecCommand(comm)
        log_line.scrivi_log(CStr(aggiornamento_data), TableName, rowguid, comm, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
			Return rc
		Else
			' A deletion is recorded in seltaren_cancellazioni only after the row is gone. If this
			' insert fails, the row stays deleted and the failing code is returned.
			comm = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES" & _
				"(" & ValidateData.SQLString(TableName) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico,,True) & "," & ValidateData.SQLString(tipo_canc,,True) & ")"

			rc = DB.ExecCommand(comm)
			If rc <> "OK" Then
				Return rc
			End If
		End If
		Return rc
	End Function

	''' <summary>
	''' Loads the matching row into this same instance. If no row matches, Read returns "NF" and the
	''' fields keep their previous values.
	''' </summary>
	Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
		Dim strSQL As String = "SELECT * FROM " & TableName & " WHERE rowguid = '{" & _rowguid.ToString & "}'"
		rc = [Read](strSQL, DB)
		Return rc
	End Function

	''' <summary>
	''' A failure code from getView is returned unchanged. An empty view gives "NF". Otherwise
	''' Load_Record reads the first row (riga 0).
	''' </summary>
	Private Function [Read](ByVal strSQL As String, ByRef DB As SQL) As String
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
    ''' Each flag column is read as an integer, and any non-zero value becomes True. versione goes
    ''' through CInt on the integer reader's result. token_postazione and rc are not read from the
    ''' row. With an empty view, "NF" is returned and no field is changed.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
		If Dw.Count > 0 Then
			rowguid = Dw.getGuidValue(riga, "rowguid")
			attiva_pas = (Dw.getIntegerValue(riga, "attiva_pas") <> 0)
			versione = CInt(Dw.getIntegerValue(riga, "versione"))
			last_ID = Dw.getStringValue(riga, "last_ID")
			stato = Dw.getStringValue(riga, "stato")
			data = Dw.getDateTimeValue(riga, "data")
			data_invio = Dw.getDateTimeValue(riga, "data_invio")
			no_anamnesi = (Dw.getIntegerValue(riga, "no_anamnesi") <> 0)
			no_problemi = (Dw.getIntegerValue(riga, "no_problemi") <> 0)
			no_allergie = (Dw.getIntegerValue(riga, "no_allergie") <> 0)
			no_segni_vitali = (Dw.getIntegerValue(riga, "no_segni_vitali") <> 0)
			no_terapia_abituale = (Dw.getIntegerValue(riga, "no_terapia_abituale") <> 0)
			no_esami_abituali = (Dw.getIntegerValue(riga, "no_esami_abituali") <> 0)
			no_esami_prescritti = (Dw.getIntegerValue(riga, "no_esami_prescritti") <> 0)
			vital_signs = (Dw.getIntegerValue(riga, "vital_signs") <> 0)
			alerts = (Dw.getIntegerValue(riga, "alerts") <> 0)
			social_history = (Dw.getIntegerValue(riga, "social_history") <> 0)
			family_history = (Dw.getIntegerValue(riga, "family_history") <> 0)
			medications = (Dw.getIntegerValue(riga, "medications") <> 0)
			medical_equipment = (Dw.getIntegerValue(riga, "medical_equipment") <> 0)
			functional_status = (Dw.getIntegerValue(riga, "functional_status") <> 0)
			problems = (Dw.getIntegerValue(riga, "problems") <> 0)
			procedures = (Dw.getIntegerValue(riga, "procedures") <> 0)
			plan_of_care = (Dw.getIntegerValue(riga, "plan_of_care") <> 0)
			results = (Dw.getIntegerValue(riga, "results") <> 0)
			encounters = (Dw.getIntegerValue(riga, "encounters") <> 0)
			immunizations = (Dw.getIntegerValue(riga, "immunizations") <> 0)

			inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
			aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
			inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
			aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
			ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
			rc = "OK"
		Else
			rc = "NF"
		End If
		Return rc
	End Function

	''' <summary>
	''' MemberwiseClone makes a shallow copy of every field, including rc and the private table
	''' name.
	''' </summary>
	Function clone() As Object Implements INetRecord.clone
		Return MyClass.MemberwiseClone
    End Function

    ''' <summary>
    ''' Interface overload that runs InsertNet with logging on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface overload that executes the update with logging on, instead of returning the
    ''' script.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
End Class

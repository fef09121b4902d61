' Maps one row of tab_drg_2, which holds drg_2 alongside drg_1, onto public fields and persists it
' with SQL strings executed through DB, returning a status string that is also kept in rc. Insert
' requires a non-blank drg_2 not yet in the table, inserts rowguid plus the creation stamp, and
' then Update stamps the change and UpdateNet writes the remaining columns matched by rowguid.
' InsertNet and UpdateNet skip the checks and the stamping. Delete records each removal in
' seltaren_cancellazioni.
Imports System.Xml.Serialization
Public Class Record_tab_drg_2
	Inherits SerializableData

#Region "Campi del record"
	''' <summary>
	''' Key for every update, delete and read; fresh for each new instance, replaced by Load_Record
	''' with the stored one.
	''' </summary>
	Public rowguid as Guid = System.Guid.NewGuid
	Public descrizione As String = ""
	Public drg_1 As String = ""
	Public drg_2 As String = ""
	Public nota As String = ""
	Public aggiornamento_data As DateTime = Now
	Public aggiornamento_medico As String = ""
	Public inserimento_data As DateTime = Now
	Public inserimento_medico As String = ""
#End Region

	''' <summary>
	''' Excluded from XML serialization; last status, "NF" until a method runs.
	''' </summary>
	<XmlIgnore> _
	Public rc As String = "NF"

#Region "Insert"
	Public Function Insert(ByRef DB As SQL) As String
		Dim strSQL As String
		Dim Dw As DataView = Nothing
		' Only an empty creator takes the session user, so one already on the object survives.
		If inserimento_medico = "" Then
			inserimento_medico = DB.CodiceFiscaleUtente
		End If

		' Only drg_2 is checked here; drg_1 may be blank. A code made of spaces trims to length 0
		' and fails with no query.
		If Len(drg_2.Trim()) > 0 Then
			' Single quotes are doubled, so O'K becomes O''K inside the literal; the comparison
			' uses the untrimmed code.
			strSQL = "SELECT * FROM tab_drg_2 WHERE drg_2 = '" & drg_2.Replace("'", "''") & "'"
			rc = DB.getViewLocal(strSQL, "tab_drg_2", Dw)
			If rc <> "OK" Then
			Return rc
			End If
			' A match on drg_2 ends the insert, keeping that column unique on this path.
			If Dw.Count > 0 Then
			Dw.Dispose()
			rc = "Chiave duplicata: il codice icd é già esistente."
			Return rc
			End If
		Else
			rc = "Il codice icd non può essere nullo."
			Return rc
		End If
		Dw.Dispose()

		' Just rowguid and the creation pair; the other columns arrive through the Update call
		' below.
		strSQL = "INSERT tab_drg_2 (rowguid,inserimento_data,inserimento_medico) VALUES('{" + Me.rowguid.ToString() + "}'," + ValidateData.SQLDateTime(Me.inserimento_data) + "," + ValidateData.SQLString(Me.inserimento_medico,0,True) + ")"
		rc = DB.execCommand_SQL(strSQL)
		If rc <> "OK" Then Return rc
		rc = Update(DB)
		Return rc
	End Function

    ''' <summary>
    ''' Writes without the blank or duplicate check or the creator default and calls UpdateNet, so
    ''' the change stamp the object carries is stored as is.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        'Inserisce solo il rowguid, servir perch lesolver in tabella update va a fare un update per inserirli
        Dim strsql As String
        strsql = "INSERT tab_drg_2 (rowguid,inserimento_data,inserimento_medico) VALUES('{" + Me.rowguid.ToString() + "}'," + ValidateData.SQLDateTime(Me.inserimento_data) + "," + ValidateData.SQLString(Me.inserimento_medico, 0, True) + ")"
        rc = DB.execCommand_SQL(strsql)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB)
        Return rc

    End Function

#End Region

#Region "Update"
	Public Function Update(ByRef DB As SQL) As String
		aggiornamento_data = Now
		aggiornamento_medico = DB.CodiceFiscaleUtente
		rc = UpdateNet(DB)
		Return rc
	End Function

	Public Function UpdateNet(ByRef DB As SQL) As String

        Dim strSQL As String
        ' drg_1 and drg_2 are both rewritten; the inserimento columns are never touched by an
        ' update.
        strSQL = "UPDATE tab_drg_2 set descrizione = " + ValidateData.SQLString(Me.descrizione,0,True) + ",drg_1 = " + ValidateData.SQLString(Me.drg_1,0,True) + ",drg_2 = " + ValidateData.SQLString(Me.drg_2,0,True) + ",nota = " + ValidateData.SQLString(Me.nota,0,True) + ",aggiornamento_data = " + ValidateData.SQLDateTime(Me.aggiornamento_data) + ",aggiornamento_medico = " + ValidateData.SQLString(Me.aggiornamento_medico,0,True) + " WHERE rowguid = '{" + Me.rowguid.ToString() + "}'" 
		rc = DB.execCommand_SQL(strSQL)
		Return rc
	End Function

#End Region

#Region "Delete"
	Public Function Delete(ByRef DB As SQL) As String
		Dim strSQL As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        strSQL = "DELETE FROM tab_drg_2  WHERE rowguid = '{" + Me.rowguid.ToString() + "}'" 
		rc = DB.execCommand_SQL(strSQL)
		' A failed delete returns at once with no log row; otherwise the log insert's status is
		' returned.
		If rc <> "OK" Then Return rc

		strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico) VALUES(" + ValidateData.SQLString("tab_drg_2",0,True) + "," + ValidateData.SQLGuid(Me.rowguid) + "," + ValidateData.SQLDateTime(Me.aggiornamento_data) + "," + ValidateData.SQLString(Me.aggiornamento_medico,0,True) + ")"
		rc = DB.execCommand_SQL(strSQL)

		Return rc
	End Function

#End Region

#Region "Read"
	Public Function ReadByGuid(ByVal _rowguid as Guid, ByRef DB As SQL) As String
		Dim strSQL As String
		strSQL = "SELECT * FROM tab_drg_2 WHERE rowguid = '{" + _rowguid.ToString + "}'"
		rc = Read(strSQL, DB)
		Return rc
	End Function

	''' <summary>
	''' A query failure passes its status through; zero rows give "NF"; otherwise Load_Record
	''' decides.
	''' </summary>
	Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
		rc = DB.getViewLocal(strSQL, "tab_drg_2", Dw)
		If rc <> "OK" Then Return rc

		If Dw.Count > 0 Then
			rc = Load_Record(Dw)
		Else
			rc = "NF"
		End If

		Return rc
	End Function

	''' <summary>
	''' Can be called directly with an already fetched view; any rows after the first are ignored.
	''' </summary>
	Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then

			rowguid = CType(Dw(0)("rowguid"), Guid)
			descrizione = Dw.getStringValue(0, "descrizione", True)
			drg_1 = Dw.getStringValue(0, "drg_1", True)
            drg_2 = Dw.getStringValue(0, "drg_2", True)
			nota = Dw.getStringValue(0, "nota", True)
			aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
			aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico", True)
			inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
			inserimento_medico = Dw.getStringValue(0, "inserimento_medico", True)

			rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
	End Function
#End Region
	''' <summary>
	''' Removes every row without writing any entries to seltaren_cancellazioni.
	''' </summary>
	Public Shared Function svuota_tabella(ByRef DB As SQL) As String
		' Being Shared, it returns the status without touching rc.
		Return DB.execCommand_SQL("TRUNCATE TABLE tab_drg_2")
	End Function

	End Class

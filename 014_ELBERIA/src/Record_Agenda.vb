' Maps one row of the seltaren_agenda table to an object, and reads, inserts, updates and deletes
' it with SQL strings run through the SQL helper. Each call returns the helper's status text and
' copies it into rc. Insert and InsertNet add a row holding only the key and the creation stamp,
' then fill every other column through UpdateNet, which Update also reaches. With a networked
' archive, appuntamento and note are encoded with Security before writing and decoded after
' writing or loading, so in memory they stay plain. Deletions also leave a trace row in
' seltaren_cancellazioni.
Imports System.Data.SqlClient
Public Class Record_Agenda
    Inherits SerializableData
    Implements INetRecord
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property data As Date
    Public Property ora_inizio As Integer
    Public Property ora_fine As Integer
    Public Property appuntamento As String
    Public Property note As String
    Public Property tipo As Integer
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico

    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    ''' <summary>
    ''' Security instance used by code and decode. It is created in New and shared with any copy
    ''' made by clone.
    ''' </summary>
    Dim mySec As Security
    Const TableName = "seltaren_agenda"
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    Dim _myTableName As String = TableName
    ''' <summary>
    ''' Status of the last database call, excluded from XML serialization. "OK" marks success and
    ''' "NF" means no row was loaded.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' Encodes appuntamento and note in place. UpdateNet calls it only with a networked archive and
    ''' calls decode afterwards, so the object holds plain text again.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        appuntamento = mySec.code(appuntamento, False)
        note = mySec.code(note, False)
    End Sub
    Public Sub decode() Implements INetRecord.decode
        appuntamento = mySec.decode(appuntamento, False)
        note = mySec.decode(note, False)
    End Sub
    Public Sub New()
        ' init
        mySec = New Security
        ' A random key that Insert, InsertNet or a load later replaces.
        rowguid = Guid.NewGuid
        data = Today
        ora_inizio = 0
        ora_fine = 0
        appuntamento = ""
        note = ""
        tipo = -1
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        ' Starts as NF because nothing has been read yet.
        rc = "NF"
    End Sub

    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' Fills the creator only when the caller left it empty, so a preset value is kept.
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        ' The key text is the day as dd/MM/yyyy, then the start hour, then a trailing 0. For
        ' example, hour 9 appends "90" and hour 10 appends "100" to the day text, so two
        ' appointments on the same day and hour produce the same key text.
        rowguid = SQL.vguid(Format(data, "dd/MM/yyyy") & ora_inizio.ToString & "0")
        Dim strCOmmand As String
        ' Only the key and creation columns are written here. The Update that follows fills the
        ' rest, and it is skipped if this insert does not return OK, leaving rc as the failure
        ' text.
        strCOmmand = "INSERT seltaren_agenda (rowguid,inserimento_data,inserimento_medico) VALUES(" _
                    & "'{" & rowguid.ToString & "}'" _
                    & "," & ValidateData.SQLDateTime(inserimento_data) _
                    & "," & ValidateData.SQLString(inserimento_medico, 0, True) _
                    & ")"

        rc = DB.ExecCommand(strCOmmand)
        ' Every attempt is passed to scrivi_log with its status before the result is checked.
        scrivi_log(inserimento_data, TableName, rowguid, strCOmmand, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        If rc <> "OK" Then
            Return rc
        End If
        rc = Update(DB, loggable)

        Return rc

    End Function
    ''' <summary>
    ''' Works like Insert, but keeps the creator and update stamps already on the object instead of
    ''' taking the current user, and goes straight to UpdateNet.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        rowguid = SQL.vguid(Format(data, "dd/MM/yyyy") & ora_inizio.ToString & "0")
        Dim strCOmmand As String
        strCOmmand = "INSERT seltaren_agenda (rowguid,inserimento_data,inserimento_medico) VALUES(" _
                    & "'{" & rowguid.ToString & "}'" _
                    & "," & ValidateData.SQLDateTime(inserimento_data) _
                    & "," & ValidateData.SQLString(inserimento_medico, 0, True) _
                    & ")"

        rc = DB.ExecCommand(strCOmmand)
        scrivi_log(inserimento_data, TableName, rowguid, strCOmmand, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB, False, loggable)

        Return rc
    End Function
    ''' <summary>
    ''' Stamps the current time and user before writing, whereas UpdateNet writes the stamps exactly
    ''' as they are on the object.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim strCommandIns As String = ""
        Dim strSQL As String
        ' With a networked archive the text fields are encoded in place and the sync time is set
        ' to now. Without one, ultima_sincronizzazione is left out of the UPDATE.
        If DB.Archivio_Rete <> "" Then
            code()
            strCommandIns = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        ' The stored key is rebuilt from date and start hour, while the WHERE matches the current
        ' rowguid. Moving an appointment to another date or hour therefore gives the row a new
        ' rowguid in the table, and this object takes the new one once the update succeeds.
        strSQL = "UPDATE seltaren_agenda set " _
                    & "rowguid = '{" & SQL.vguid(Format(data, "dd/MM/yyyy") & ora_inizio.ToString & "0").ToString & "}'" _
                    & ",data = " & ValidateData.SQLDateTime(data) _
                    & ",appuntamento = " & ValidateData.SQLString(appuntamento, 0, True) _
                    & ",note = " & ValidateData.SQLString(note, 0, True) _
                    & ",ora_inizio = " & ValidateData.SQLInteger(ora_inizio) _
                    & ",ora_fine = " & ValidateData.SQLInteger(ora_fine) _
                    & ",tipo = " & ValidateData.SQLInteger(tipo) _
                    & ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) _
                    & ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) _
                    & ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) _
                    & ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) _
                    & ",token_postazione = ''" _
                    & strCommandIns _
                    & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' With a networked archive the fields are decoded again before the script is returned.
        If return_script = True Then
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            Return strSQL & ";"
        End If
        rc = DB.ExecCommand(strSQL)
        If DB.Archivio_Rete <> "" Then
            decode()
        End If
        scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        ' The object takes the key rebuilt from date and start hour only after a successful write,
        ' so after a failure it still points to the old row.
        If rc = "OK" Then
            rowguid = SQL.vguid(Format(data, "dd/MM/yyyy") & ora_inizio.ToString & "0")
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Interface entry point that calls the full overload with logging on.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        ' These stamps are not written to the agenda row. They become the time and user of the
        ' cancellation record.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        strSQL = "DELETE FROM seltaren_agenda WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        End If
        ' Reached only when the delete returned OK. Its status is what the method returns, so if
        ' this insert fails the agenda row is already gone with no cancellation entry.
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" _
                & ValidateData.SQLString(TableName, 0, True) _
                & "," & ValidateData.SQLGuid(rowguid) _
                & "," & ValidateData.SQLDateTime(aggiornamento_data) _
                & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) _
                & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid

        Dim strCommand As String
        strCommand = "SELECT * FROM seltaren_agenda WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strCommand, DB)
        Return rc

    End Function
    ''' <summary>
    ''' The data parameter hides the data property inside this method.
    ''' </summary>
    Public Function ReadByDateTime(ByVal data As DateTime, ByVal ore As Integer, ByRef DB As SQL) As String

        Dim strCommand As String
        Dim d1 As DateTime
        Dim d2 As DateTime
        ' The range from midnight up to the next midnight, excluding it, matches any time of day
        ' on that date, while ora_inizio must equal ore exactly.
        d1 = data.Date
        d2 = data.Date.AddDays(1)
        strCommand = "SELECT * FROM seltaren_agenda WHERE data >= " & ValidateData.SQLDate(d1) & " AND data < " _
            & ValidateData.SQLDate(d2) & "AND ora_inizio = " & ore.ToString
        rc = Read(strCommand, DB)
        Return rc

    End Function
    ''' <summary>
    ''' Loads only the first matching row. A failed query returns the helper's status unchanged, and
    ''' an empty result gives NF.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB, 0)
            Return rc
        Else
            rc = "NF"
            Return rc
        End If

    End Function
    ''' <summary>
    ''' riga picks the row to copy. When networked the text fields are decoded, because UpdateNet
    ''' stores them encoded.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            Me.rowguid = Dw(riga).Item("rowguid")
            Me.data = Dw.getDateTimeValue(riga, "data")
            Me.ora_inizio = Dw.getIntegerValue(riga, "ora_inizio")
            Me.ora_fine = Dw.getIntegerValue(riga, "ora_fine")
            Me.appuntamento = Dw.getStringValue(riga, "appuntamento", True)
            Me.note = Dw.getStringValue(riga, "note", True)
            Me.tipo = Dw.getIntegerValue(riga, "tipo")
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            rc = "OK"
            Return rc
        Else
            rc = "NF"
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Interface form with logging on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface form with return_script False, so the UPDATE is executed rather than returned.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function
    ''' <summary>
    ''' MemberwiseClone copies field values, so the copy shares the same Security instance as this
    ''' object.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone()
    End Function
End Class

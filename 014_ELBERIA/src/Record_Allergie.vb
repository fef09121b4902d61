''' <summary>
''' Maps one row of the allergy table onto properties and saves it by building SQL text. Insert
''' first writes a stub row holding only the key and creation fields, then fills every other column
''' with a full UPDATE keyed on rowguid. When the connection has a network archive set, descrizione
''' and codice_atc are encoded before the UPDATE is built and decoded afterwards, and they are
''' decoded after a read, so between calls the object holds plain text. The rc property keeps the
''' result code of the last operation: "OK", "NF", or whatever ExecCommand returned.
''' </summary>
Public Class Record_Allergie
	Inherits SerializableData
	Implements INetRecord
  Implements IClinicalRecord
	'seltaren_allergie
  Public Const TableName As String = "seltaren_allergie"
	' Campi del record
	Public Property rowguid As Guid Implements INetRecord.rowguid
  Public Property codice As Guid Implements IClinicalRecord.codice
  Public Property data_inizio As Date
  Public Property data_fine As Date
  Public Property descrizione As String
  Public Property codice_atc As String
  Public Property chiuso As Char
	Public Property inserimento_data As Date Implements INetRecord.inserimento_data
  Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
  Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
  Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
  Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
  Dim mySec As New Security
  ''' <summary>
  ''' Only the two free-text fields go through mySec. UpdateNet calls this just before building its
  ''' statement and calls decode right after, so the pair must stay balanced.
  ''' </summary>
  Public Sub code() Implements INetRecord.code
    descrizione = mySec.code(descrizione, False)
    codice_atc = mySec.code(codice_atc, False)
  End Sub
  Public Sub decode() Implements INetRecord.decode
    descrizione = mySec.decode(descrizione, False)
    codice_atc = mySec.decode(codice_atc, False)
  End Sub
  Public Sub New()
    MyBase.New()
    rowguid = Guid.NewGuid
    codice = Guid.Empty
    data_inizio = Today
    ' Day and month are both 1, so this literal gives the same date whichever order the culture
    ' reads it in. It serves as an early default, as does ultima_sincronizzazione below.
    data_fine = "01/01/1800"
    descrizione = ""
    codice_atc = ""
    chiuso = "N"c
    inserimento_medico = ""
    aggiornamento_medico = ""
    inserimento_data = Now
    aggiornamento_data = Now
    ultima_sincronizzazione = "01/01/1800"
    ' A freshly built object reports "NF" until it is read or saved.
    rc = "NF"
  End Sub
  ''' <summary>
  ''' The stub INSERT is followed by Update, which also stamps aggiornamento_data and
  ''' aggiornamento_medico. The code returned and logged is the update's result, while the logged
  ''' statement is the INSERT text.
  ''' </summary>
  Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
    If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
    Dim strSQL As String
    strSQL = "INSERT seltaren_allergie (rowguid" & _
        ",inserimento_data" & _
        ",inserimento_medico" & _
        ") VALUES(" & _
        "'{" & rowguid.ToString & "}'," & _
          SQLDateTime(inserimento_data) & "," & _
          SQLString(inserimento_medico) & _
        ")"
    rc = DB.ExecCommand(strSQL)
    If rc <> "OK" Then
      Return rc
    Else
      rc = Update(DB, loggable)
      scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
      Return rc
    End If
  End Function
  ''' <summary>
  ''' Unlike Insert, this leaves inserimento_medico as it is and calls UpdateNet directly. The
  ''' aggiornamento fields therefore keep whatever values the object already holds.
  ''' </summary>
  Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
    Dim strSQL As String
    strSQL = "INSERT seltaren_allergie (rowguid" & _
        ",inserimento_data" & _
        ",inserimento_medico" & _
        ") VALUES(" & _
        "'{" & rowguid.ToString & "}'," & _
          SQLDateTime(inserimento_data) & "," & _
          SQLString(inserimento_medico) & _
        ")"
    rc = DB.ExecCommand(strSQL)
    If rc <> "OK" Then
      Return rc
    Else
      rc = UpdateNet(DB, , loggable)
      scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
      Return rc
    End If
  End Function
	''' <summary>
	''' Stamps the current time and user, then delegates the whole write to UpdateNet.
	''' </summary>
	Public Function Update(ByRef db As SQL, Optional ByVal loggable As Boolean = True) As String
    aggiornamento_data = Now
    aggiornamento_medico = db.CodiceFiscaleUtente
    rc = UpdateNet(db, , loggable)
    Return rc
  End Function
  Public Function UpdateNet(ByRef db As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
    Dim strSQLsinc As String = ""
    ' With a network archive set, the text fields are stored encoded and the statement also
    ' records the synchronisation time.
    If db.Archivio_Rete <> "" Then
      code()
      strSQLsinc = ",ultima_sincronizzazione = " & SQLDateTime(Now)
    End If
    Dim strSQL As String
    ' Every column is rewritten from the object's current values, and token_postazione is always
    ' cleared.
    strSQL = "UPDATE " & TableName & " set " & _
        "codice = " & SQLGuid(codice) & _
        ",data_inizio = " & SQLDateTime(data_inizio) & _
        ",data_fine = " & SQLDateTime(data_fine) & _
        ",descrizione = " & SQLString(descrizione) & _
        ",codice_atc = " & SQLString(codice_atc) & _
        ",chiuso = " & SQLString(chiuso) & _
        ",inserimento_data = " & SQLDateTime(inserimento_data) & _
        ",inserimento_medico = " & SQLString(inserimento_medico) & _
        ",aggiornamento_data = " & SQLDateTime(aggiornamento_data) & _
        ",aggiornamento_medico = " & SQLString(aggiornamento_medico) & _
        ",token_postazione = ''" & _
        strSQLsinc & _
        " WHERE rowguid = '{" & rowguid.ToString & "}'"
    ' In script mode nothing is executed or logged. The statement comes back with a trailing ";"
    ' so the caller can run it later.
    If return_script Then
      If db.Archivio_Rete <> "" Then decode()
      Return strSQL & ";"
    Else
      rc = db.ExecCommand(strSQL)
      ' Restores plain text once the statement has run, as the script path does before it
      ' returns.
      If db.Archivio_Rete <> "" Then decode()
      scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, db)
      Return rc
    End If
  End Function
  Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
    Dim strSQL As String
    strSQL = "SELECT * FROM " & TableName & " WHERE rowguid = '{" & _rowguid.ToString & "}'"
    rc = [Read](strSQL, DB)
    Return rc
  End Function
	''' <summary>
	''' Interface entry point. It forwards with logging enabled, and the deletion type defaults to
	''' "AUT".
	''' </summary>
	Public Function Delete(ByRef db As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
    Return Delete(db, tipo_canc, True)
  End Function
	Public Function Delete(ByRef db As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
    Dim strSQL As String
    aggiornamento_data = Now
    aggiornamento_medico = db.CodiceFiscaleUtente
    strSQL = "DELETE FROM " & TableName & " " & _
    " WHERE rowguid = '{" & rowguid.ToString & "}'"
    ' The log is written before rc is checked, so failed deletes are logged too.
    rc = db.ExecCommand(strSQL)
    scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, db)
    If rc <> "OK" Then
      Return rc
    Else
      'registrazione della cancellazione
      strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" & _
        " VALUES(" & SQLString(TableName) & "," & SQLGuid(rowguid) & "," & SQLDateTime(aggiornamento_data) & "," & SQLString(aggiornamento_medico) & "," & SQLString(tipo_canc) & ")"
      ' On success the deletion is recorded in seltaren_cancellazioni with the table, guid, time,
      ' user and type. This second insert's code is what the method returns, and it is not logged.
      rc = db.ExecCommand(strSQL)
      Return rc
    End If
  End Function
	Private Function [Read](ByVal strSQL As String, ByRef DB As SQL) As String
    Dim dw As myDataView = Nothing
    rc = DB.getView(dw, strSQL, TableName)
    If rc <> "OK" Then
      Return rc
    Else
      ' Only the first row of the view is loaded. An empty result sets rc to "NF".
      If dw.Count > 0 Then
        rc = Load_Record(dw, DB)
        Return rc
      Else
        rc = "NF"
        Return rc
      End If
    End If
  End Function
  ''' <summary>
  ''' riga picks the row to copy and must lie within the view when Count is above zero.
  ''' </summary>
  Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
    If Dw.Count > 0 Then
      rowguid = CType(Dw.Item(riga)("rowguid"), Guid)
      ' A NULL codice leaves the current value in place, which is Guid.Empty on a new object.
      If Not IsDBNull(Dw.Item(riga)("codice")) Then
        codice = CType(Dw.Item(riga)("codice"), Guid)
      End If
      data_inizio = Dw.getDateTimeValue(riga, "data_inizio")
      data_fine = Dw.getDateTimeValue(riga, "data_fine")
      descrizione = Dw.getStringValue(riga, "descrizione", True)
      codice_atc = Dw.getStringValue(riga, "codice_atc", True)
      ' The string is assigned to a Char property, so only its first character is kept; "S"
      ' becomes "S"c.
      chiuso = Dw.getStringValue(riga, "chiuso", True)
      inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
      aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
      inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
      aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
      ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
      ' Undoes the encoding that UpdateNet applied when the row was written through a network
      ' archive.
      If DB.Archivio_Rete <> "" Then decode()
      rc = "OK"
    Else
      rc = "NF"
    End If
    Return rc
  End Function
  Public Function clone() As Object
    ' Shallow copy: the clone shares the same mySec instance as the original.
    Return Me.MemberwiseClone
  End Function
  Private Function IClinicalRecord_clone() As Object Implements IClinicalRecord.clone
    Return Me.clone
  End Function
  Private Function INetRecord_clone() As Object Implements INetRecord.clone
    Return Me.clone
  End Function
  ''' <summary>
  ''' Exposes the table-name constant through the interface under a private name.
  ''' </summary>
  Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
	''' <summary>
	''' Excluded from XML serialisation, so a deserialised object keeps the "NF" set in New.
	''' </summary>
	<Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc
	''' <summary>
	''' Interface overload. It always logs.
	''' </summary>
	Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
    Return InsertNet(DB, True)
  End Function
  ''' <summary>
  ''' Interface overload. It always executes the statement and logs it, never returning a script.
  ''' </summary>
  Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
    Return UpdateNet(DB, False, True)
  End Function
End Class

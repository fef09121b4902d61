' Maps one row of the seltaren_rischi table to an object and moves it to and from the database
' using SQL text built by concatenation through the ValidateData helpers. An insert writes only
' the key and the creation fields, then fills every other column with an UPDATE on the same
' rowguid. When the connection's Archivio_Rete is not empty, problema and codice_icd are run
' through code() before the UPDATE text is built and through decode() afterwards, and loaded rows
' are decoded, so the in-memory values stay plain. Operations keep their result string in rc,
' where "OK" means success and "NF" means no row, and most of them pass it to scrivi_log.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization

Public Class Record_Rischi
    Inherits SerializableData
    Implements INetRecord

    Public Const TableName As String = "seltaren_rischi"
    ''' <summary>
    ''' Set on construction and used as the key by every UPDATE, DELETE and read, so a new object
    ''' has its own key before Insert runs.
    ''' </summary>
    Public Property rowguid As Guid = Guid.NewGuid() Implements ELBERIA.INetRecord.rowguid
    Public Property codice As Guid = Guid.Empty
    Public Property data_inizio As Date = Today
    ''' <summary>
    ''' Converted implicitly from the string when the object is built; day and month are both 01, so
    ''' the result is the same in either order.
    ''' </summary>
    Public Property data_fine As Date = "01/01/1800"
    Public Property problema As String = ""
    Public Property codice_icd As String = ""
    ''' <summary>
    ''' Load_Record assigns a String here, which VB narrows to that string's first character.
    ''' </summary>
    Public Property chiuso As Char = "N"c
    Public Property inserimento_data As Date = Now Implements ELBERIA.INetRecord.inserimento_data
    Public Property inserimento_medico As String = "" Implements ELBERIA.INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date = Now Implements ELBERIA.INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String = "" Implements ELBERIA.INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date = "01/01/1800" Implements ELBERIA.INetRecord.ultima_sincronizzazione

    ''' <summary>
    ''' Per-instance copy of the constant, exposed only through the interface's TableName.
    ''' </summary>
    Dim _myTableName As String = TableName
    Private ReadOnly Property INetRecord_TableName As String Implements ELBERIA.INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property

    ''' <summary>
    ''' Kept out of XML serialization; it holds "NF" until an operation sets it.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property rc() As String = "NF" Implements ELBERIA.INetRecord.rc

    Dim mySec As New Security
    ''' <summary>
    ''' code() and decode() overwrite the two fields in place, so callers must pair them to leave
    ''' the object holding plain values.
    ''' </summary>
    Public Sub code() Implements ELBERIA.INetRecord.code
        problema = mySec.code(problema, False)
        codice_icd = mySec.code(codice_icd, False)
    End Sub
    Public Sub decode() Implements ELBERIA.INetRecord.decode
        problema = mySec.decode(problema, False)
        codice_icd = mySec.decode(codice_icd, False)
    End Sub


    ''' <summary>
    ''' If inserimento_medico is blank, it takes the connection's user. The INSERT's error is
    ''' returned as is; on success, Update fills the other columns and its result is both returned
    ''' and logged alongside the INSERT text.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional loggable As Boolean = True) As String

        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If

        Dim sql As String = "INSERT seltaren_rischi (rowguid,inserimento_data,inserimento_medico) VALUES('{" + rowguid.ToString + "}'," + ELBERIA.ValidateData.SQLDateTime(inserimento_data) + "," + ELBERIA.ValidateData.SQLString(inserimento_medico, 0, True) + ")"
        rc = DB.ExecCommand(sql)
        If rc <> "OK" Then
            Return rc
        Else
            Me.rc = Update(DB, loggable)
            scrivi_log(inserimento_data, TableName, Me.rowguid, sql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Same two steps as Insert, but inserimento_medico and the aggiornamento fields keep the
    ''' values the object already holds, because UpdateNet is called directly.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        Dim sql As String = "INSERT seltaren_rischi (rowguid,inserimento_data,inserimento_medico) VALUES('{" + rowguid.ToString + "}'," + ELBERIA.ValidateData.SQLDateTime(inserimento_data) + "," + ELBERIA.ValidateData.SQLString(inserimento_medico, 0, True) + ")"
        rc = DB.ExecCommand(sql)
        If rc <> "OK" Then
            Return rc
        Else
            Me.rc = UpdateNet(DB, False, loggable)
            scrivi_log(inserimento_data, TableName, Me.rowguid, sql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Stamps the current time and the connection's user as the last update, then always executes
    ''' through UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' Writes every column except rowguid and clears token_postazione. With return_script True, it
    ''' returns the statement plus ";" without executing or logging it.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional loggable As Boolean = True) As String
        Dim strUltimaSincronizzazione As String = ""
        ' The ultima_sincronizzazione column gets the current time, but the property itself is not
        ' changed.
        If DB.Archivio_Rete <> "" Then
            code()
            strUltimaSincronizzazione = ",ultima_sincronizzazione = " + ELBERIA.ValidateData.SQLDateTime(Now)
        End If
        Dim sql As String = "UPDATE seltaren_rischi set " & _
                                            "codice = " + ELBERIA.ValidateData.SQLGuid(codice) + "," + _
                                            "data_inizio = " + ELBERIA.ValidateData.SQLDateTime(data_inizio) + "," + _
                                            "data_fine = " + ELBERIA.ValidateData.SQLDateTime(data_fine) + "," + _
                                            "problema = " + ELBERIA.ValidateData.SQLString(problema, 0, True) + "," + _
                                            "codice_icd = " + ELBERIA.ValidateData.SQLString(codice_icd, 0, True) + "," + _
                                            "chiuso = " + ELBERIA.ValidateData.SQLString(chiuso, 0, True) + "," + _
                                            "inserimento_data = " + ELBERIA.ValidateData.SQLDateTime(inserimento_data) + "," + _
                                            "inserimento_medico = " + ELBERIA.ValidateData.SQLString(inserimento_medico, 0, True) + "," + _
                                            "aggiornamento_data = " + ELBERIA.ValidateData.SQLDateTime(aggiornamento_data) + "," + _
                                            "aggiornamento_medico = " + ELBERIA.ValidateData.SQLString(aggiornamento_medico, 0, True) + "," + _
                                            "token_postazione = ''" + strUltimaSincronizzazione + _
                                            " WHERE rowguid = '{" + rowguid.ToString + "}'"
        If return_script Then
            ' Decoding in both branches restores the plain values that code() replaced above.
            If DB.Archivio_Rete <> "" Then decode()
            Return sql + ";"
        Else
            rc = DB.ExecCommand(sql)
            If DB.Archivio_Rete <> "" Then decode()
            scrivi_log(aggiornamento_data, TableName, rowguid, sql, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' On "NF" or an error, the object's fields are left as they were, because Load_Record is not
    ''' reached.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements ELBERIA.INetRecord.ReadByGuid
        Dim sqlString As String = "SELECT * FROM seltaren_rischi WHERE rowguid = '{" + _rowguid.ToString + "}'"
        rc = Read(sqlString, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Interface form: always logs, and the deletion type defaults to "AUT".
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements ELBERIA.INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' The aggiornamento fields are set on the object only; they are not written to the deleted
    ''' row, but they supply the time and user for the log and the deletion record.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional loggable As Boolean = True) As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim sql As String = "DELETE FROM seltaren_rischi  WHERE rowguid = '{" + rowguid.ToString + "}'"
        rc = DB.ExecCommand(sql)
        ' Logged whether or not the DELETE succeeded.
        scrivi_log(aggiornamento_data, TableName, Me.rowguid, sql, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        Else
            ' After a successful delete, the table, guid, time, user and deletion type are stored
            ' in seltaren_cancellazioni. The caller gets this insert's result, not the delete's.
            sql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " + _
                  "VALUES(" + ELBERIA.ValidateData.SQLString(TableName, 0, True) + "," + ELBERIA.ValidateData.SQLGuid(rowguid) + "," + ELBERIA.ValidateData.SQLDateTime(aggiornamento_data) + "," + ELBERIA.ValidateData.SQLString(aggiornamento_medico, 0, True) + "," + ELBERIA.ValidateData.SQLString(tipo_canc, 0, True) + ")"
            rc = DB.ExecCommand(sql)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' A non-"OK" result from getView is passed back unchanged; an empty view yields "NF".
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        Else
            If Dw.Count > 0 Then
                rc = Load_Record(Dw, DB)
            Else
                rc = "NF"
            End If
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Copies row riga (default 0) into the fields, so riga must be below Dw.Count. If the codice
    ''' column is DBNull, codice keeps its previous value.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements ELBERIA.INetRecord.Load_Record
        If Dw.Count > 0 Then
            Me.rowguid = Dw(riga).Item("rowguid")
            If Not IsDBNull(Dw(riga).Item("codice")) Then Me.codice = Dw(riga).Item("codice")
            Me.data_inizio = Dw.getDateTimeValue(riga, "data_inizio")
            Me.data_fine = Dw.getDateTimeValue(riga, "data_fine")
            Me.problema = Dw.getStringValue(riga, "problema", True)
            Me.codice_icd = Dw.getStringValue(riga, "codice_icd", True)
            Me.chiuso = Dw.getStringValue(riga, "chiuso", True)
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' Stored text fields are coded when Archivio_Rete is set, so they are decoded here to
            ' match what UpdateNet expects before it calls code() again.
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    Public Function clone() As Object Implements ELBERIA.INetRecord.clone
        ' The copy is shallow, so the clone shares the same mySec instance.
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Interface form: always logs and runs the update step through UpdateNet.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements ELBERIA.INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface form: executes immediately and logs.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements ELBERIA.INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
End Class

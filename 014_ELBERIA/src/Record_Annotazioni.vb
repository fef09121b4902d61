' Maps one row of the seltaren_annotazioni table to an object and saves it through SQL text built
' by concatenation. Insert writes a bare row with only the key and creation fields, then UpdateNet
' writes every content column. When DB.Archivio_Rete is non-empty, nota is encoded with the shared
' Security object just before the UPDATE and decoded after it and after loading, so in memory it
' stays plain. Every operation stores its status string in rc and returns it: "OK" on success,
' "NF" when no row was found.
Imports System.Xml.Serialization

Public Class Record_Annotazioni
    Inherits SerializableData
    Implements INetRecord
    ''' <summary>
    ''' The SQL statements below spell the table name out literally, so changing this constant does
    ''' not change which table they use.
    ''' </summary>
    Public Const TableName As String = "seltaren_annotazioni"
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property oggetto As String
    Public Property nota As String
    ''' <summary>
    ''' Declared Long, but it is read with getIntegerValue and written with sqlInteger.
    ''' </summary>
    Public Property colore As Long
    Public Property top As Integer
    Public Property left As Integer
    Public Property width As Integer
    Public Property height As Integer

    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
    ''' <summary>
    ''' Created once per instance and used only by code and decode; a clone made by MemberwiseClone
    ''' shares the same instance.
    ''' </summary>
    Private mySec As Security

    ''' <summary>
    ''' Replaces nota in place, so calling it twice encodes twice; every call in this class is
    ''' paired with decode.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        nota = mySec.code(nota, False)
    End Sub
    Public Sub decode() Implements INetRecord.decode
        nota = mySec.decode(nota, False)
    End Sub
    ''' <summary>
    ''' Each new instance gets a fresh GUID, which Load_Record overwrites when a row is read; rc
    ''' starts at "NF" to mark a record not yet loaded.
    ''' </summary>
    Sub New()
        _myTableName = Record_Annotazioni.TableName
        mySec = New Security
        rowguid = System.Guid.NewGuid
        oggetto = ""
        nota = ""
        colore = 0
        top = 0
        left = 0
        width = 0
        height = 0
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub
    ''' <summary>
    ''' Fills inserimento_medico with the current user only when it is empty. If the INSERT fails,
    ''' it returns that result and skips the update; otherwise the logged and returned value is the
    ''' result of Update.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "INSERT seltaren_annotazioni (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.sqlString(inserimento_medico, 0, True) & ")"
        rc = DB.execCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = Me.Update(DB, loggable)
        log_line.scrivi_log(Me.inserimento_data, "seltaren_annotazioni", Me.rowguid, strSQL, rc, loggable, [Global].GB.log_inserts, [Global].GB.log_inserts_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Unlike Insert, this keeps inserimento_medico and the aggiornamento fields as they are, and
    ''' does not stamp the current user or time.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String = "INSERT seltaren_annotazioni (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.sqlString(inserimento_medico, 0, True) & ")"
        rc = DB.execCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB, False, loggable)
        log_line.scrivi_log(Me.inserimento_data, "seltaren_annotazioni", Me.rowguid, strSQL, rc, loggable, [Global].GB.log_inserts, [Global].GB.log_inserts_file, DB)
        Return rc
    End Function


    ''' <summary>
    ''' Stamps the current time and user before delegating, so every update made through this path
    ''' records who changed the row.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = Me.UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' With return_script True, it builds and returns the statement with a trailing ";" but does
    ''' not execute or log it. Every UPDATE clears token_postazione, and ultima_sincronizzazione is
    ''' set only when a network archive is in use.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim str1 As String = ""
        If DB.Archivio_Rete <> "" Then
            Me.code()
            str1 = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        ' top and left are bracketed because they are SQL keywords.
        Dim strSQL As String = "UPDATE seltaren_annotazioni set oggetto = " & ValidateData.sqlString(oggetto, 0, True) & ",nota = " & ValidateData.sqlString(nota, 0, True) & ",colore = " & ValidateData.sqlInteger(colore) & ",[top] = " & ValidateData.sqlInteger(top) & ",[left] = " & ValidateData.sqlInteger(left) & ",width = " & ValidateData.sqlInteger(width) & ",height = " & ValidateData.sqlInteger(height) & ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & ",inserimento_medico = " & ValidateData.sqlString(inserimento_medico, 0, True) & ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & ",aggiornamento_medico = " & ValidateData.sqlString(aggiornamento_medico, 0, True) & ",token_postazione = ''" & str1 & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script Then
            ' nota must be decoded here as well, otherwise the object would keep the encoded text
            ' after the script is returned.
            If DB.Archivio_Rete <> "" Then Me.decode()
            Return strSQL & ";"
        End If
        rc = DB.execCommand(strSQL)
        If DB.Archivio_Rete <> "" Then Me.decode()
        log_line.scrivi_log(Me.aggiornamento_data, "seltaren_annotazioni", Me.rowguid, strSQL, rc, loggable, [Global].GB.log_updates, [Global].GB.log_updates_file, DB)
        Return rc
    End Function
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Me.Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' The delete is logged whatever its result. A row is added to seltaren_cancellazioni only after the
    ''' delete returns "OK", and that insert's result is what gets returned.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        ' Stamping before the DELETE lets the seltaren_cancellazioni row record who deleted the
        ' record and when; the object keeps these values afterwards.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strSQL As String = "DELETE FROM seltaren_annotazioni  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.execCommand(strSQL)
        log_line.scrivi_log(Me.aggiornamento_data, "seltaren_annotazioni", Me.rowguid, strSQL, rc, loggable, [Global].GB.log_deletes, [Global].GB.log_deletes_file, DB)
        If rc <> "OK" Then Return rc

        'Insert Deleted record info
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.sqlString("seltaren_annotazioni", 0, True) & "," & ValidateData.sqlGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.sqlString(aggiornamento_medico, 0, True) & "," & ValidateData.sqlString(tipo_canc, 0, True) & ")"
        rc = DB.execCommand(strSQL)
        Return rc
    End Function
    ''' <summary>
    ''' If no row matches, rc becomes "NF" and the fields keep their earlier values.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_annotazioni WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Only the first row of the view is loaded, even if the query returns several.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, "seltaren_annotazioni")
        If rc <> "OK" Then Return rc
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' riga picks the row. The rowguid is taken directly from the row without conversion. After
    ''' loading, nota is decoded when a network archive is in use, so a loaded record holds plain
    ''' text.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            Me.rowguid = Dw(riga)("rowguid")
            Me.oggetto = Dw.getStringValue(riga, "oggetto", True)
            Me.nota = Dw.getStringValue(riga, "nota", True)
            Me.colore = Dw.getIntegerValue(riga, "colore")
            ' Each position and size value is narrowed with Qy.CIntx before being stored in its
            ' Integer property.
            Me.top = Qy.CIntx(Dw.getIntegerValue(riga, "top"))
            Me.left = Qy.CIntx(Dw.getIntegerValue(riga, "left"))
            Me.width = Qy.CIntx(Dw.getIntegerValue(riga, "width"))
            Me.height = Qy.CIntx(Dw.getIntegerValue(riga, "height"))
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            If DB.Archivio_Rete <> "" Then Me.decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' This is a shallow copy: the strings and dates are copied by value or reference as usual, and
    ''' the Security object is shared.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' These interface versions always log, and UpdateNet executes the statement instead of
    ''' returning the script.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB, True)
    End Function

    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False, True)
    End Function

    ''' <summary>
    ''' rc is excluded from XML serialization, so a serialized record does not carry the status of
    ''' its last operation.
    ''' </summary>
    <XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc

End Class

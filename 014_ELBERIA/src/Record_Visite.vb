''' <summary>
''' Holds one row of the seltaren_visite table and reads and writes it through the SQL helper, with
''' rc keeping the last outcome: "OK", "NF" or whatever ExecCommand or getView returned. Insert and
''' InsertNet first write a row holding only rowguid and the insertion fields, then fill every other
''' column with one UPDATE keyed on rowguid. When DB.Archivio_Rete is not empty, memo, sindrome and
''' icd are encoded through Security just before the SQL is built and decoded right after, and
''' decoded again on load, so the in-memory values stay plain. Delete removes the row and then adds
''' an entry to seltaren_cancellazioni.
''' </summary>
Public Class Record_Visite
    Inherits SerializableData
    Implements Global.ELBERIA.INetRecord
    ''' <summary>
    ''' The SQL strings below spell the table name out literally; this constant is used only for
    ''' logging, getView and the cancellation entry, so a rename has to change both.
    ''' </summary>
    Public Const TableName As String = "seltaren_visite"
    ''' <summary>
    ''' The key that every UPDATE, DELETE and ReadByGuid statement filters on.
    ''' </summary>
    Public Property rowguid() As Guid Implements Global.ELBERIA.INetRecord.rowguid
    Public Property codice As Guid
    Public Property data As Date
    Public Property memo As String
    Public Property sindrome As String
    Public Property domicilio As Char
    Public Property studio As Char
    Public Property icd As String
    Public Property inserimento_data As Date Implements Global.ELBERIA.INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements Global.ELBERIA.INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements Global.ELBERIA.INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements Global.ELBERIA.INetRecord.aggiornamento_medico
    ''' <summary>
    ''' Only loaded from the database: UpdateNet writes this column as the server-side current time
    ''' and never writes this property's value.
    ''' </summary>
    Public Property ultima_sincronizzazione As Date Implements Global.ELBERIA.INetRecord.ultima_sincronizzazione
    Public Property PaS As String
    ''' <summary>
    ''' Kept out of XmlSerializer output, so a serialized record carries no result code.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property rc As String Implements Global.ELBERIA.INetRecord.rc
    ' restituisce il tablename
    Private ReadOnly Property myTableName As String Implements Global.ELBERIA.INetRecord.TableName
        Get
            ' Returns _myTableName, which starts as TableName; this private member is reachable
            ' only through INetRecord, while Me.TableName in the calls below is the shared
            ' constant.
            myTableName = _myTableName
        End Get
    End Property
    '   codifica e decodifica campi (se richiamate multiple volte sullo stesso valore, non codificano piu')
    Dim mySec As New Security
    ''' <summary>
    ''' Only these three columns are encoded; all other columns are always sent as plain values.
    ''' </summary>
    Public Sub code() Implements Global.ELBERIA.INetRecord.code
        Me.memo = mySec.code(Me.memo, False)
        Me.sindrome = mySec.code(Me.sindrome, False)
        Me.icd = mySec.code(Me.icd, False)
    End Sub
    Public Sub decode() Implements Global.ELBERIA.INetRecord.decode
        ' An exception stops the remaining decodes: if sindrome fails, memo is already decoded
        ' while sindrome and icd keep their stored values.
        Try
            Me.memo = mySec.decode(Me.memo, False)
            Me.sindrome = mySec.decode(Me.sindrome, False)
            Me.icd = mySec.decode(Me.icd, False)
        Catch ex As Exception
            ' questo serve solo nel primissimo periodo perchè i valori sono già codificati ma il default del campo è ancora non codificato
            ' i valori da non codificare vengono solo sbiancati
        End Try
    End Sub
    '
    ''
    '' costruttore
    ''
    '
    Private _myTableName As String = TableName
    ''' <summary>
    ''' A new random rowguid lets a fresh instance be passed straight to Insert; rc stays "NF" until
    ''' a read or a write sets it.
    ''' </summary>
    Public Sub New()
        Me.rowguid = Guid.NewGuid()
        codice = Guid.Empty
        data = Today
        memo = ""
        sindrome = ""
        domicilio = "N"
        studio = "S"
        icd = ""
        PaS = "S"
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ' The string is turned into a Date by VB's implicit conversion, which follows the current
        ' culture.
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub
    ''
    '' compila una riga della tabella e la inserisce nel database
    ''
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' The current user is filled in only when no inserting doctor is set; InsertNet skips this
        ' and keeps whatever value the record already holds.
        If Me.inserimento_medico = "" Then Me.inserimento_medico = DB.CodiceFiscaleUtente
        ' If this INSERT fails, its rc is returned and Update never runs, so no half-filled row
        ' gets an UPDATE.
        Dim Strsql As String = "INSERT seltaren_visite (rowguid,inserimento_data,inserimento_medico) " &
        "VALUES('{" & rowguid.ToString() & "}'," &
        ValidateData.SQLDateTime(inserimento_data) & "," &
        ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(Strsql)
        If rc <> "OK" Then Return rc ' fine errore
        ' esegue l'update per inserire i valori
        rc = Me.Update(DB, loggable)
        ' The INSERT text is logged, but rc at this point is the result of Update.
        scrivi_log(Me.inserimento_data, Me.TableName, Me.rowguid, Strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Unlike Insert, this calls UpdateNet directly, so aggiornamento_data and aggiornamento_medico
    ''' keep the values already in the object instead of being stamped now.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim Strsql As String = "INSERT seltaren_visite (rowguid,inserimento_data,inserimento_medico) " &
        "VALUES('{" & rowguid.ToString() & "}'," &
        ValidateData.SQLDateTime(inserimento_data) & "," &
        ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(Strsql)
        If rc <> "OK" Then Return rc ' fine errore
        ' esegue l'update per inserire i valori
        rc = Me.UpdateNet(DB, False, loggable)
        scrivi_log(Me.inserimento_data, Me.TableName, Me.rowguid, Strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''
    '' aggiorna un record e lo scrive sul database
    ''
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' Update only stamps the update time and user, then delegates; passing False for
        ' return_script makes UpdateNet execute the statement.
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''
    '' aggiorna il record sul server
    ''
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim ul_sin As String = ""
        ' With Archivio_Rete set, the fields are encoded in place and ultima_sincronizzazione is
        ' added to the SET list; otherwise that column is left untouched.
        If DB.Archivio_Rete <> "" Then
            code()
            ul_sin = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        ' Every column is rewritten on each call, and token_postazione is always cleared to an
        ' empty string.
        Dim Strsql As String = "UPDATE seltaren_visite set " & _
                "codice = " & ValidateData.SQLGuid(Me.codice) & "," & _
                "data = " & ValidateData.SQLDateTime(Me.data) & "," & _
                "memo = " & ValidateData.SQLString(Me.memo) & "," & _
                "sindrome = " & ValidateData.SQLString(Me.sindrome) & "," & _
                "domicilio = " & ValidateData.SQLString(Me.domicilio) & "," & _
                "studio = " & ValidateData.SQLString(Me.studio) & "," & _
                "icd = " & ValidateData.SQLString(Me.icd) & "," & _
                "inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & "," & _
                "inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico) & "," & _
                "aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & _
                "aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico) & "," & _
                "PaS = " & ValidateData.SQLString(Me.PaS) & "," & _
                "token_postazione = ''" &
                ul_sin & " WHERE rowguid = '{" & rowguid.ToString() & "}'"
        ' With return_script the statement is returned with ";" appended and not executed; decode
        ' still runs, because code() has already changed the object's own fields.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return Strsql & ";"
        End If
        rc = DB.ExecCommand(Strsql)
        ' Decoding runs whatever ExecCommand returned, so the caller never sees encoded fields
        ' after the call.
        If DB.Archivio_Rete <> "" Then decode()
        scrivi_log(Me.aggiornamento_data, Me.TableName, Me.rowguid, Strsql, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function
    ''
    '' cancella una riga dalla tabella
    ''
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String Implements Global.ELBERIA.INetRecord.Delete
        ' The INetRecord overload forwards with logging enabled.
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' The update stamps change only the in-memory object; they supply the date and user written
    ''' into the cancellation entry.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim Strsql As String = "DELETE FROM seltaren_visite  WHERE rowguid = '{" & rowguid.ToString() & "}'"
        rc = DB.ExecCommand(Strsql)
        ' The log is written before rc is checked, so failed deletes are logged too.
        scrivi_log(Me.aggiornamento_data, Me.TableName, Me.rowguid, Strsql, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then Return rc ' fine errore
        ' aggiunge la riga nella tabella delle cancellazioni
        Strsql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " &
            "VALUES(" & ValidateData.SQLString(Me.TableName) & "," &
            ValidateData.SQLGuid(Me.rowguid) & "," &
            ValidateData.SQLDateTime(Me.aggiornamento_data) & "," &
            ValidateData.SQLString(Me.aggiornamento_medico) & "," &
            ValidateData.SQLString(tipo_canc) & ")"
        ' The rc returned is that of the cancellation insert; the DELETE has already run by this
        ' point.
        rc = DB.ExecCommand(Strsql)
        Return rc
    End Function
    ''
    '' legge una riga della tabella per codice e ne controlla l'esistenza (ritorna "NF")
    ''
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements Global.ELBERIA.INetRecord.ReadByGuid
        ' When no row matches, the result is "NF" and the object's fields stay as they were.
        Dim Strsql As String = "SELECT * FROM seltaren_visite WHERE rowguid = '{" & _rowguid.ToString() & "}'"
        rc = Read(Strsql, DB)
        Return rc
    End Function
    ''
    '' legge un record dal database in base alla query passata come primo parametro
    ''
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        ' Only the first row of the view is loaded; an error from getView is passed back
        ' unchanged.
        Dim Dr As myDataView = Nothing, trovati As Integer
        rc = DB.getView(Dr, strSQL, Me.TableName)
        If rc <> "OK" Then Return rc ' fine errore
        trovati = Dr.Count
        If trovati > 0 Then
            rc = Load_Record(Dr, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''
    '' carica i valori di un record nella classe
    ''
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements Global.ELBERIA.INetRecord.Load_Record
        ' Loads row riga of the view; a NULL codice leaves the current value in place.
        If Dw.Count > 0 Then
            rowguid = Dw(riga)!rowguid
            If Not IsDBNull(Dw(riga)!codice) Then codice = Dw(riga)!codice
            data = Dw.getDateTimeValue(riga, "data")
            memo = Dw.getStringValue(riga, "memo")
            sindrome = Dw.getStringValue(riga, "sindrome")
            domicilio = Dw.getStringValue(riga, "domicilio")
            studio = Dw.getStringValue(riga, "studio")
            icd = Dw.getStringValue(riga, "icd")
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            PaS = Dw.getStringValue(riga, "PaS")
            ' Decoding here pairs with the encoding in UpdateNet, so values loaded from a network
            ' archive are plain in memory.
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''
    '' restituisce un clone della classe
    ''
    Public Function clone() As Object Implements Global.ELBERIA.INetRecord.clone
        ' MemberwiseClone is shallow, so the clone shares the same Security instance as the
        ' original.
        Return MemberwiseClone()
    End Function
    ''
    '' versioni semplificate delle funzioni (coi parametri opzionali)
    ''
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        ' These one-argument overloads satisfy INetRecord by forwarding with loggable True and
        ' return_script False.
        Return Me.InsertNet(DB, True)
    End Function
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False, True)
    End Function
End Class

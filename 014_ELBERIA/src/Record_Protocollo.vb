' Maps one row of the seltaren_protocolli table to an object and reads, inserts, updates and
' deletes that row by building SQL text that runs through the SQL object. Insert writes a skeleton
' row holding only rowguid and the insertion fields, then fills every other column with the UPDATE
' that UpdateNet builds. When DB.Archivio_Rete is not empty, code() runs before the UPDATE text is
' built and decode() runs after it, and the sync timestamp is also set. Each operation leaves its
' status string in rc, where "OK" means success and "NF" means no row was found.
Imports System.Xml.Serialization

Public Class Record_Protocollo
    Inherits SerializableData
    Implements INetRecord
    ''' <summary>
    ''' Every statement in this class builds its table name from this constant, except the SELECT in
    ''' NuovoNumero, which spells the name out.
    ''' </summary>
    Public Const TableName As String = "seltaren_protocolli"

    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property data_creazione As DateTime
    Public Property data_scadenza As DateTime
    Public Property data_invio As DateTime
    Public Property elenco As Integer
    Public Property tipo As String
    Public Property titolo As String
    Public Property primo_invio As String
    Public Property stato As String
    Public Property codice_1 As String
    Public Property codice_2 As String
    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
    ''' <summary>
    ''' Gives the interface the table name without adding a second public property for it.
    ''' </summary>
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    ''' <summary>
    ''' The status code belongs to the last operation, not to the record, so it is not written when
    ''' the object is serialized to XML.
    ''' </summary>
    <XmlIgnore()> _
    Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' Gives the next list number: the highest elenco plus one. If the top row has elenco 41 it
    ''' returns 42, and an empty table gives 1. Any failure of the query returns -1, so callers must
    ''' check for it before using the number.
    ''' </summary>
    Public Function NuovoNumero(ByRef DB As SQL) As Long
        Dim strSQL As String
        Dim Dw_Prot As myDataView = Nothing
        'Legge il massimo record della tabella 
        strSQL = "SELECT * FROM seltaren_protocolli ORDER by elenco desc"
        rc = DB.getView(Dw_Prot, strSQL, TableName)
        If rc = "OK" Then
            If Dw_Prot.Count > 0 Then
                ' The rows are sorted by elenco in descending order, so row 0 holds the current
                ' maximum.
                NuovoNumero = Dw_Prot.getIntegerValue(0, "elenco")
                NuovoNumero = NuovoNumero + 1
            Else
                NuovoNumero = 1
            End If
        Else
            Return -1
        End If
    End Function


    ' Inserisce i dati nel database - Funzione chiamata prima dell'insert a DB
    Public Sub code() Implements INetRecord.code
    End Sub
    ' Redecodifica i dati letti dal database, la chiama dopo un fetch dati dal DB
    Public Sub decode() Implements INetRecord.decode
    End Sub

    ''' <summary>
    ''' A new record gets a fresh rowguid, the status "bozza" and today as its creation date. The
    ''' send, expiry and sync dates start at 01/01/1800. rc stays "NF" until something is saved or
    ''' loaded.
    ''' </summary>
    Public Sub New()
        rowguid = System.Guid.NewGuid()

        data_creazione = Today
        data_invio = CDate("01/01/1800")
        data_scadenza = CDate("01/01/1800")

        elenco = 0
        primo_invio = "N"
        tipo = ""
        titolo = ""
        stato = "bozza"
        codice_1 = ""
        codice_2 = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = CDate("01/01/1800")
        rc = "NF"

    End Sub

    ''' <summary>
    ''' Inserts only the key and the insertion fields, then calls Update to write everything else,
    ''' which also sets the update user and time. If the INSERT fails, Update is never called and
    ''' the INSERT's error is returned.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        ' A record with no inserting user takes the current user from DB.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
         "'{" & rowguid.ToString & "}'," & _
         ValidateData.SQLDateTime(inserimento_data) & "," & _
         ValidateData.SQLString(inserimento_medico, , True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Works like Insert, but it does not fill in the inserting user and it calls UpdateNet
    ''' directly. Every field, including the update user and time, is therefore written exactly as
    ''' it is held in the object.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String

        Dim strSQL As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
            "'{" & rowguid.ToString & "}'," & _
            ValidateData.SQLDateTime(inserimento_data) & "," & _
            ValidateData.SQLString(inserimento_medico, , True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB, False)
        Return rc
    End Function
    ''' <summary>
    ''' Sets the update time and the current user, then writes the whole row.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False)
        Return rc
    End Function
    ''' <summary>
    ''' Writes every column of the row that matches rowguid and always clears token_postazione. The
    ''' sync timestamp is set to now only when DB.Archivio_Rete is not empty.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim st_sync As String = ""
        ' code() runs here only in the same case in which decode() runs again after the statement,
        ' so the two calls always come in pairs.
        If DB.Archivio_Rete <> "" Then
            code()
            st_sync = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim strSQL As String = "UPDATE " & TableName & _
           " set data_creazione = " & ValidateData.SQLDateTime(data_creazione) & _
           ",data_invio = " & ValidateData.SQLDateTime(data_invio) & _
           ",data_scadenza = " & ValidateData.SQLDateTime(data_scadenza) & _
           ",tipo = " & ValidateData.SQLString(tipo, , True) & _
           ",elenco = " & ValidateData.SQLInteger(elenco) & _
           ",primo_invio = " & ValidateData.SQLString(primo_invio, , True) & _
           ",titolo = " & ValidateData.SQLString(titolo, , True) & _
           ",stato = " & ValidateData.SQLString(stato, , True) & _
           ",codice_1 = " & ValidateData.SQLString(codice_1, , True) & _
           ",codice_2 = " & ValidateData.SQLString(codice_2, , True) & _
           ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & _
           ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, , True) & _
           ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
           ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, , True) & _
           ",token_postazione = ''" & _
           st_sync & _
           " WHERE rowguid = '{" & rowguid.ToString & "}'"


        ' Returns the statement without running it. code() has already run by this point, so
        ' decode() runs first.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        End If

        rc = DB.ExecCommand(strSQL)
        ' decode() runs even when the command fails.
        If DB.Archivio_Rete <> "" Then decode()


        Return rc
    End Function

    ''' <summary>
    ''' Wraps the GUID in braces, in the same form that Insert writes it.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM " & TableName & " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Sets the update user and time, deletes the row, then records the deletion in
    ''' seltaren_cancellazioni, with tipo_canc defaulting to "AUT". The returned code comes from the
    ''' logging INSERT, so a failure there is reported even though the row is already gone.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strSQL As String = "DELETE FROM " & TableName & "  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        ' If the row delete fails, nothing is written to seltaren_cancellazioni.
        If rc <> "OK" Then Return rc

        'Lo inserisce nella tabella cancellazioni
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & _
            ValidateData.SQLString(TableName, , True) & "," & _
            ValidateData.SQLGuid(rowguid) & "," & _
            ValidateData.SQLDateTime(aggiornamento_data) & "," & _
            ValidateData.SQLString(aggiornamento_medico, , True) & "," & _
            ValidateData.SQLString(tipo_canc, , True) & ")"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' Runs a query and loads only its first row into this object. An empty result gives "NF" and
    ''' leaves the fields as they were.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw_SELTAREN As myDataView = Nothing

        rc = DB.getView(Dw_SELTAREN, strSQL, TableName)
        If rc <> "OK" Then Return rc
        If Dw_SELTAREN.Count > 0 Then
            rc = Load_Record(Dw_SELTAREN, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc

    End Function

    ''' <summary>
    ''' Copies the columns of row riga into the fields and returns "OK". It returns "NF" only when
    ''' the view is empty.
    ''' </summary>
    Public Overloads Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            rowguid = Dw.Item(riga)("rowguid")
            data_invio = Dw.getDateTimeValue(riga, "data_invio")
            data_creazione = Dw.getDateTimeValue(riga, "data_creazione")
            data_scadenza = Dw.getDateTimeValue(riga, "data_scadenza")
            elenco = Dw.getIntegerValue(riga, "elenco")
            tipo = Dw.getStringValue(riga, "tipo", True)
            stato = Dw.getStringValue(riga, "stato", True)
            titolo = Dw.getStringValue(riga, "titolo", True)
            codice_1 = Dw.getStringValue(riga, "codice_1", True)
            codice_2 = Dw.getStringValue(riga, "codice_2", True)
            ' CChar keeps only the first character of the stored value, so "SI" would become "S".
            primo_invio = CChar(Dw.getStringValue(riga, "primo_invio", True))
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Every field is a string or a value type, so this shallow copy can be changed without
    ''' affecting the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Puts InsertNet behind the interface, which expects a different method name.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function

    ''' <summary>
    ''' Satisfies the interface signature, which has no return_script argument, and always runs the
    ''' statement.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function

End Class

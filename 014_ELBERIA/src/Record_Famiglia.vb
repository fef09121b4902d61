Public Class Record_Famiglia
    Inherits SerializableData
    Implements INetRecord
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property codice As System.Guid
    Public Property capofamiglia As System.Guid
    Public Property cognome As String
    Public Property nome As String
    Public Property codice_fiscale As String
    Public Property grado As String

    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
    Private mySec As New Security
    Public Const TableName As String = "seltaren_famiglia"
    Private _myTableName As String = Record_Famiglia.TableName
    Private ReadOnly Property iTableName As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property

    ''' <summary>
    ''' rc is excluded from XML serialization, so a deserialized record has rc set by the
    ''' constructor.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Pulisce la stringa dalle lettere potenzialmente pericolose
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        grado = mySec.code(grado, False)
        cognome = mySec.code(cognome, False)
        nome = mySec.code(nome, False)
        codice_fiscale = mySec.code(codice_fiscale, False)

    End Sub

    Public Sub decode() Implements INetRecord.decode
        grado = mySec.decode(grado, False)
        cognome = mySec.decode(cognome, False)
        nome = mySec.decode(nome, False)
        codice_fiscale = mySec.decode(codice_fiscale, False)
    End Sub

    ''' <summary>
    ''' Inizializza l'oggetto serializzabile
    ''' </summary>
    Public Sub New()
        ' Each new object gets its own rowguid. ReadByGuid or Load_Record replace it with the
        ' stored one.
        rowguid = System.Guid.NewGuid
        codice = System.Guid.Empty
        capofamiglia = System.Guid.Empty
        cognome = ""
        nome = ""
        codice_fiscale = ""
        grado = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ' The string literal is converted to DateTime using the current culture's date format.
        ultima_sincronizzazione = "01/01/1800"
        ' "NF" marks an object that has not been read from or saved to the database yet.
        rc = "NF"

    End Sub
    ''' <summary>
    ''' Esegue un insert e poi l' update
    ''' </summary>
    ''' <param name="DB">Connessione al database</param>
    ''' <returns>OK se andato bene altrimenti Stringa errore</returns>
    Function Insert(ByRef DB As SQL) As String
        ' An empty inserting user is replaced by the current user's tax code. InsertNet does not
        ' do this, so it keeps the record's own audit values.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        ' Only the key and the insertion audit columns are written here. The remaining columns are
        ' filled by the Update call below, which also stamps the update date and user.
        strSQL = "INSERT seltaren_famiglia (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & _
        ValidateData.SQLDateTime(inserimento_data) & "," & _
        ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        ' If the insert fails, Update is skipped and the database error is returned as it is.
        If Not rc = "OK" Then Return rc
        rc = Update(DB)
        Return rc
    End Function
    ''' <summary>
    ''' Esegue un insert solo nella tabella di rete
    ''' </summary>
    ''' <param name="DB">Connessione di rete</param>
    ''' <returns>OK se andato bene altrimenti Stringa errore</returns>
    Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "INSERT seltaren_famiglia (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & _
        ValidateData.SQLDateTime(inserimento_data) & "," & _
        ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If Not rc = "OK" Then Return rc
        ' UpdateNet is called directly rather than Update, so the update date and user that came
        ' with the record are kept.
        rc = UpdateNet(DB, False)
        Return rc
    End Function
    ''' <summary>
    ''' Aggiorna il record sulla tabella corrente e se il DB e' la rete lo aggiorna anche !
    ''' </summary>
    ''' <param name="DB">Connessione al Database</param>
    ''' <returns>OK se andato bene altrimenti stringa errore</returns>
    Function Update(ByRef DB As SQL) As String
        ' The update date and user are always overwritten with now and the current user before
        ' writing.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False)
        Return rc
    End Function
    ''' <summary>
    ''' Aggiorna il record sulla tabella
    ''' </summary>
    ''' <param name="DB">Connessione al Database di rete</param>
    ''' <param name="return_script">Default = False se fosse TRUE la stringa mi viene SOLO restituite e non eseguita</param>
    ''' <returns>OK se andato bene altrimenti stringa errore</returns>
    Overloads Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim aggiornamento_rete As String = ""
        If Not DB.Archivio_Rete = "" Then
            ' With a network archive the text fields are encoded in place before the SQL is built.
            ' They stay encoded until the decode() below runs, so no other code should read them
            ' in between.
            code()
            aggiornamento_rete = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        ' Every update clears token_postazione. ultima_sincronizzazione is written only when a
        ' network archive is set.
        Dim strSQL As String = "UPDATE seltaren_famiglia set" & _
                               " codice = " & ValidateData.SQLGuid(codice) & _
                               ",capofamiglia = " & ValidateData.SQLGuid(capofamiglia) & _
                               ",grado = " & ValidateData.SQLString(grado, 0, True) & _
                               ",cognome = " & ValidateData.SQLString(cognome, 0, True) & _
                               ",nome = " & ValidateData.SQLString(nome, 0, True) & _
                               ",codice_fiscale = " & ValidateData.SQLString(codice_fiscale, 0, True) & _
                               ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & _
                               ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & _
                               ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
                               ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & _
                               ",token_postazione = ''" & _
                               aggiornamento_rete & _
                               " WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script Then
            If Not DB.Archivio_Rete = "" Then decode()
            Return strSQL & ";"
        Else
            ' The fields are decoded even when the command fails, so the object is returned in
            ' readable form whatever rc holds.
            rc = DB.ExecCommand(strSQL)
            If Not DB.Archivio_Rete = "" Then
                'Dato che ho operato una conversione "in uscita" la porto in locale
                decode()
            End If
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Cancella il record e genera un entry nella tabelle seltaren_cancellazioni
    ''' </summary>
    ''' <param name="DB">Connessione al Database</param>
    ''' <param name="tipo_canc">Per ora usare solo AUT per cancellazione automatica</param>
    Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Dim strSQL As String
        ' These are set in memory only, to stamp the deletion log entry.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        ' The deletion log row is written only after the delete returns OK. If logging then fails,
        ' the row is already gone and rc holds the logging error.
        strSQL = "DELETE FROM seltaren_famiglia " & _
        " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        If Not rc = "OK" Then Return rc
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & _
                ValidateData.SQLString(TableName, 0, True) & "," & _
                ValidateData.SQLGuid(rowguid) & "," & _
                ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function
    Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_famiglia WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Ricerco il record e lo carico se lo trovo.
    ''' </summary>
    ''' <param name="strSQL">SQL che sara' eseguito</param>
    ''' <param name="DB">Connessione al Database</param>
    ''' <returns>OK se tutto bene OK oppure stringa errore</returns>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
            Dim Dw As myDataView = Nothing

            rc = DB.getView(Dw, strSQL, TableName)
            If Not rc = "OK" Then
                Return rc
            End If
            ' An empty result gives "NF" and leaves every field unchanged.
            If Dw.Count > 0 Then
                rc = Load_Record(Dw, DB, 0)
            Else
                'Suggerisco di creare un record vergine
                rc = "NF"
            End If
            Return rc
    End Function

    Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        ' Only the row count is checked, so riga must already be below Dw.Count.
        If Dw.Count > 0 Then
            rowguid = Dw(riga)("rowguid")
            ' A null codice or capofamiglia keeps the current value, which is Guid.Empty on a
            ' fresh object.
            If Not IsDBNull(Dw(riga)("codice")) Then codice = Dw(riga)("codice")
            If Not IsDBNull(Dw(riga)("capofamiglia")) Then capofamiglia = Dw(riga)("capofamiglia")
            grado = Dw.getStringValue(riga, "grado", True)

            cognome = Dw.getStringValue(riga, "cognome", True)
            nome = Dw.getStringValue(riga, "nome", True)
            codice_fiscale = Dw.getStringValue(riga, "codice_fiscale", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' Rows read through a network archive hold encoded text and are decoded right after
            ' loading.
            If Not DB.Archivio_Rete = "" Then
                'Dato che ho operato una conversione "in uscita" la porto in locale
                decode()
            End If
            rc = "OK"
        Else
            rc = "NF" 'Non Trovato
        End If
        Return rc
    End Function
    Public Function clone() As Object Implements INetRecord.clone
        ' This is a shallow copy, so the clone and the original share the same mySec instance.
        Return Me.MemberwiseClone
    End Function
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function
    ''' <summary>
    ''' This satisfies INetRecord.UpdateNet and always executes the script.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function

End Class

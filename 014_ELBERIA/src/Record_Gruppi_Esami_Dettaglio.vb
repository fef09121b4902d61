''' <summary>
''' Record of one row of seltaren_gruppi_esami_dettaglio, keyed by rowguid. Every method returns a status
''' string, "OK" on success or "NF" when no row was found, and also keeps it in rc.
''' </summary>
Public Class Record_Gruppi_Esami_Dettaglio
    Inherits ELBERIA.SerializableData
    Implements ELBERIA.INetRecord

    ''' <summary>
    ''' The key for every statement this class issues: the WHERE clause of UPDATE, DELETE and
    ''' SELECT, and the deletion log entry. The constructor generates it, so a new record can be
    ''' inserted without first asking the database for a key.
    ''' </summary>
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property id As System.Guid
    Public Property id_prestazione As System.Guid
    Public Property tipo As String
    Public Property codice_dm96 As String
    Public Property codice_reg As String
    Public Property nome As String
    Public Property branca As String
    Public Property prezzo As Double
    Public Property inserimento_data As System.DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As System.DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As System.DateTime Implements INetRecord.ultima_sincronizzazione
    Public Property catalogo As String
    Public Property codice_banca_dati As String
    ''' <summary>
    ''' The code and decode hooks required by INetRecord do nothing here, so the record is
    ''' serialized with its properties exactly as they stand.
    ''' </summary>
    Public Sub code() Implements INetRecord.code

    End Sub
    Public Sub decode() Implements INetRecord.decode

    End Sub

    ''' <summary>
    ''' The table name goes into every statement and is also the view name passed to DB.getView.
    ''' </summary>
    Public Const TableName As String = "seltaren_gruppi_esami_dettaglio"
    ''' <summary>
    ''' A private implementation that exposes the constant through INetRecord without adding a
    ''' second public member.
    ''' </summary>
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return TableName
        End Get
    End Property

    ' GESTIONE STATO CONNESSIONE DEL RECORD
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Strings start empty, so the SQLString calls in the writers receive text rather than Nothing.
    ''' rc starts at "NF" until a read or write sets it.
    ''' </summary>
    Public Sub New()
        rowguid = System.Guid.NewGuid
        id = System.Guid.Empty
        id = System.Guid.Empty
        tipo = ""
        codice_dm96 = ""
        codice_reg = ""
        nome = ""
        branca = ""
        prezzo = 0
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ' A fixed early date, given as a string that VB converts to DateTime on assignment.
        ultima_sincronizzazione = "01/01/1800"
        catalogo = ""
        codice_banca_dati = ""
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Inserting takes two steps. A minimal INSERT creates the row with its key and insertion
    ''' audit, then Update stamps the update audit with the current time and user and writes every
    ''' other column. An empty inserimento_medico is first filled with DB.CodiceFiscaleUtente.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String

        ' RECORD NEW
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If
        ' Only three columns are set here. If the following Update fails, the row stays in the
        ' table with only these columns filled, and rc holds the Update's status.
        Dim strSQL As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES(" &
                                          "'{" & Me.rowguid.ToString() & "}'," &
                                          ValidateData.SQLDateTime(Me.inserimento_data) & "," &
                                          ValidateData.SQLString(Me.inserimento_medico, 0, True) &
                                          ")"
        rc = DB.ExecCommand(strSQL)
        ' Stops before the UPDATE when the INSERT fails, for example on a rowguid that already
        ' exists.
        If rc <> "OK" Then Return rc

        rc = Me.Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Takes the same two steps as Insert, but calls UpdateNet directly. The audit fields already
    ''' on the object, such as those loaded from another row, are therefore written unchanged, and
    ''' no user is filled in.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES(" &
                                  "'{" & Me.rowguid.ToString() & "}'," &
                                  ValidateData.SQLDateTime(Me.inserimento_data) & "," &
                                  ValidateData.SQLString(Me.inserimento_medico, 0, True) &
                                  ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc

        rc = Me.UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Stamps the current time and user before delegating, so these values, not the old ones, are
    ''' what UpdateNet writes.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String

        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Overwrites every data column and all four audit columns with the object's values, and clears
    ''' token_postazione. When return_script is True, it returns the statement with a trailing ";"
    ''' instead of running it, and rc is left unchanged.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        ' CONSIDERO L'UPDATE SEMPRE EFFETUATO DAL SERVER
        Dim query As String = ""
        ' The sync time is written only when DB.Archivio_Rete is not empty; otherwise that column
        ' keeps its stored value. The leading comma appends the clause after token_postazione =
        ' ''.
        If DB.Archivio_Rete <> "" Then
            query &= ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim strSQL As String = "UPDATE " & TableName & " set id = " & ValidateData.SQLGuid(Me.id) & "," &
                                  "id_prestazione = " & ValidateData.SQLGuid(Me.id_prestazione) & "," &
                                  "tipo = " & ValidateData.SQLString(Me.tipo, 0, True) & "," &
                                  "codice_dm96 = " & ValidateData.SQLString(Me.codice_dm96, 0, True) & "," &
                                  "codice_reg = " & ValidateData.SQLString(Me.codice_reg, 0, True) & "," &
                                  "nome = " & ValidateData.SQLString(Me.nome, 0, True) & "," &
                                  "branca = " & ValidateData.SQLString(Me.branca, 0, True) & "," &
                                  "prezzo = " & ValidateData.SQLDouble(Me.prezzo) & "," &
                                  "catalogo = " & ValidateData.SQLString(Me.catalogo, 0, True) & "," &
                                  "codice_banca_dati = " & ValidateData.SQLString(Me.codice_banca_dati, 0, True) & "," &
                                  "inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & "," &
                                  "inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico, 0, True) & "," &
                                  "aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," &
                                  "aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," &
                                  "token_postazione = ''" &
                                  query &
                                  " WHERE rowguid = '{" & Me.rowguid.ToString() & "}'"
        If return_script = True Then
            Return strSQL & ";"
        Else
            rc = DB.ExecCommand(strSQL)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Deletes the row, then records the deletion in seltaren_cancellazioni with this table's name,
    ''' the rowguid, the time, the user and tipo_canc (default "AUT"). The log entry is written only
    ''' when the DELETE returns "OK". If the log insert fails, the row is already gone and rc holds
    ''' the insert's status.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        ' These values are never written to the deleted row; they become the time and user of the
        ' log entry.
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strSQL As String = "DELETE FROM " & TableName & "  WHERE rowguid = '{" & Me.rowguid.ToString() & "}'"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc

        ' VISTO CHE SONO ARRIVATO ALLA CANCELLAZIONE + SEMPLICE AGGIUNGO IL RECORD
        ' CHE CONSENTE DI CONOSCERE LE CANCELLAZIONI AVVENUTE
        ' PER EFFETTUARE POI LA SINCRONIZZAZIONE CON LE SOLE OPERAZIONI PIU' SEMPLICI DA EFFETTUARE
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" _
                & ValidateData.SQLString(TableName, 0, True) & "," _
                & ValidateData.SQLGuid(Me.rowguid) & "," _
                & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," _
                & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," _
                & ValidateData.SQLString(tipo_canc, 0, True) &
                ")"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' Loads the row into this same instance. On "NF" or an error, every property keeps its
    ''' previous value.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid

        Dim strSQL As String = "SELECT * FROM " & TableName & " WHERE rowguid = '{" & _rowguid.ToString() & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ' *************************************************************************************
    ' ROUTINE DI SERVIZIO PER LA GESTIONE DEL RECORD
    ' *************************************************************************************

    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        ' getView fills dami_dv through its ByRef argument; a status other than "OK" is returned
        ' before the view is touched.
        Dim dami_dv As myDataView = Nothing
        rc = DB.getView(dami_dv, strSQL, TableName)
        If rc <> "OK" Then Return rc

        ' Only the first row is loaded; a single row is expected for one rowguid.
        If dami_dv.Count > 0 Then
            rc = Me.Load_Record(dami_dv, DB, 0)
            Return rc
        Else
            rc = "NF"
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Copies row riga of the view into the properties. id and id_prestazione keep their current
    ''' values when the column is DBNull. Strings, the price and the dates go through the view's
    ''' typed getters. Count &gt; 0 checks only that the view is not empty, not that riga is within
    ''' it.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = Dw(riga).Item("rowguid")
            If Not IsDBNull(Dw(riga).Item("id")) Then id = Dw(riga).Item("id")
            If Not IsDBNull(Dw(riga).Item("id_prestazione")) Then id_prestazione = Dw(riga).Item("id_prestazione")
            nome = Dw.getStringValue(riga, "nome", True)
            branca = Dw.getStringValue(riga, "branca", True)
            codice_dm96 = Dw.getStringValue(riga, "codice_dm96", True)
            codice_reg = Dw.getStringValue(riga, "codice_reg", True)
            tipo = Dw.getStringValue(riga, "tipo", True)
            prezzo = Dw.getDoubleValue(riga, "prezzo")
            catalogo = Dw.getStringValue(riga, "catalogo", True)
            codice_banca_dati = Dw.getStringValue(riga, "codice_banca_dati", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Every property is a value type or a string, so reassigning a property on the copy never
    ''' changes the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function
    ''' <summary>
    ''' Maps INetRecord.InsertNet onto the public InsertNet.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function
    ''' <summary>
    ''' Satisfies the interface's UpdateNet, which always runs the statement rather than returning
    ''' it.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function
End Class

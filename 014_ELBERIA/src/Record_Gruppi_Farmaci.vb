''' <summary>
''' Record of one row of seltaren_gruppi_farmaci, keyed by rowguid. Methods return a status string, "OK"
''' on success or "NF" when no row was found, and keep it in rc.
''' </summary>
Public Class Record_Gruppi_Farmaci
    Inherits ELBERIA.SerializableData
    Implements ELBERIA.INetRecord

    ''' <summary>
    ''' The key used in every WHERE clause and in the deletion log entry. New instances get a fresh
    ''' one from the constructor.
    ''' </summary>
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property nome As String
    Public Property nota As String
    Public Property inserimento_data As System.DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As System.DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As System.DateTime Implements INetRecord.ultima_sincronizzazione
    Public Sub code() Implements INetRecord.code
        ' nessun accorgimento per la serializzazione
    End Sub
    Public Sub decode() Implements INetRecord.decode
        ' nessun accorgimento per la serializzazione
    End Sub

    ''' <summary>
    ''' The table name goes into each statement and is the view name given to DB.getView.
    ''' </summary>
    Public Const TableName As String = "seltaren_gruppi_farmaci"
    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return TableName
        End Get
    End Property

    ' GESTIONE STATO CONNESSIONE DEL RECORD
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Strings start empty and rc starts at "NF". The sync date is an early fixed string that VB
    ''' converts to DateTime.
    ''' </summary>
    Public Sub New()
        Me.rowguid = System.Guid.NewGuid
        Me.nome = ""
        Me.nota = ""
        Me.inserimento_medico = ""
        Me.aggiornamento_medico = ""
        Me.inserimento_data = Now
        Me.aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        Me.rc = "NF"
    End Sub

    ''' <summary>
    ''' Creates the row with its key and insertion audit, then calls Update to stamp the update
    ''' audit and write nome and nota. inserimento_medico defaults to DB.CodiceFiscaleUtente when it
    ''' is empty. If the second step fails, the row remains with only the three inserted columns.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String

        ' RECORD NEW
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim strSQL As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) VALUES(" &
                                  "'{" & Me.rowguid.ToString() & "}'," &
                                  ValidateData.SQLDateTime(Me.inserimento_data) & "," &
                                  ValidateData.SQLString(Me.inserimento_medico, 0, True) &
                                  ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc

        rc = Me.Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Unlike Insert, this leaves the audit fields exactly as they are on the object. A record
    ''' loaded from another row is therefore written with its original author and times.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String

        ' RECORD NEW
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
    ''' The new update time and user must be set before UpdateNet, which writes them from the
    ''' object.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String

        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Rewrites nome, nota and all four audit columns, and blanks token_postazione. With
    ''' return_script True, it returns the text ending in ";" without running it, and rc is left
    ''' unchanged.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim query As String = ""
        ' ultima_sincronizzazione is set to now only when DB.Archivio_Rete is not empty; otherwise
        ' it is left as stored.
        If DB.Archivio_Rete <> "" Then
            query &= ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim strSQL As String = "UPDATE " & TableName & " set " &
                            "nome = " & ValidateData.SQLString(Me.nome, 0, True) & "," &
                            "nota = " & ValidateData.SQLString(Me.nota, 0, True) & "," &
                                  "inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & "," &
                                  "inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico, 0, True) & "," &
                                  "aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," &
                                  "aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," &
                                  "token_postazione = ''" & query &
                                " WHERE rowguid = '{" & Me.rowguid.ToString() & "}'"

        If return_script = True Then
            Return strSQL & ";"
        Else
            rc = DB.ExecCommand(strSQL)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' After a successful DELETE, inserts a row into seltaren_cancellazioni that records the table,
    ''' the rowguid, the time, the user and tipo_canc. If the DELETE fails, nothing is logged. If
    ''' the log insert fails, the row is already deleted.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        ' These stamps serve only as the time and user of the log entry.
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
    ''' Fills this instance. When no row matches, rc becomes "NF" and the properties are unchanged.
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
        ' The view is returned through a ByRef argument of getView; on failure its status is
        ' passed straight back.
        Dim dami_dv As myDataView = Nothing
        rc = DB.getView(dami_dv, strSQL, TableName)
        If rc <> "OK" Then Return rc

        If dami_dv.Count > 0 Then
            rc = Me.Load_Record(dami_dv, DB, 0)
            Return rc
        Else
            rc = "NF"
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Reads row riga into the properties. rowguid is taken straight from the row, and the other
    ''' fields go through the typed getters. Count &gt; 0 guards only against an empty view.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = Dw(riga).Item("rowguid")
            nome = Dw.getStringValue(riga, "nome", True)
            nota = Dw.getStringValue(riga, "nota", True)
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
    ''' All properties are strings or value types, so the shallow copy can be edited without
    ''' affecting the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function
    ''' <summary>
    ''' The interface version of UpdateNet, which always executes the statement.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function
End Class

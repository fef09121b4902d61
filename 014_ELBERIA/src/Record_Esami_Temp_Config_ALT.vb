' Maps one row of seltaren_esami_temp_config_alt to a serializable record and reads and writes it
' as SQL text run through the SQL helper. Insert writes only the key and creation columns, then
' Update stamps the audit fields and hands off to UpdateNet, which rewrites every other column.
' When DB.Archivio_Rete is non-empty, the two free-text fields are encoded with Security before
' writing and decoded afterwards and on load, so the object holds plain text between calls. Every
' method reports its status through rc as "OK", "NF" or the string returned by ExecCommand or
' getView.
Imports System.Xml.Serialization
Imports System

Public Class Record_Esami_Temp_Config_ALT
    Inherits SerializableData
    Implements INetRecord

    ''' <summary>
    ''' Used both in the deletion log written by Delete and as the view name passed to getView in
    ''' Read.
    ''' </summary>
    Public Const TableName As String = "seltaren_esami_temp_config_alt"

#Region " Campi della Tabella:seltaren_esami_temp_config_alt "

    ''' <summary>
    ''' The key in every WHERE clause. The constructor sets it to Guid.Empty and nothing here
    ''' generates a new one, so Insert writes whatever value the caller has assigned.
    ''' </summary>
    Public Property rowguid() As System.Guid Implements INetRecord.rowguid
    Public Property flag_reddito() As String
    Public Property problema() As String
    Public Property nota_prescrizione() As String
    Public Property quesito_diagnostico() As String
    Public Property suggerita() As String
    Public Property priorita() As String
    Public Property a_domicilio() As String
    Public Property modo_stampa() As String
    Public Property ordine_stampa() As String
    Public Property data_prescrizione() As Date
    Public Property inserimento_data() As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico() As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data() As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico() As String Implements INetRecord.aggiornamento_medico
    Public Property tipo_accesso() As String
    Public Property da_eseguire_entro() As Integer
    ''' <summary>
    ''' Stored as two columns, description and code, by UpdateNet, but Load_Record rebuilds it from
    ''' the description alone through ReadByDescrizione.
    ''' </summary>
    Public Property categoria_statistica() As ELBERIA.Record_Categorie_Statistiche
    ''' <summary>
    ''' Per-instance encoder used only by code and decode.
    ''' </summary>
    Dim mySec As New Security
    ''' <summary>
    ''' Defaults to 1800, which is earlier than any real inserimento_data, so Delete writes no
    ''' deletion log for a record that has never been loaded with a later sync time.
    ''' </summary>
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione

#End Region

    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName 'Nome della Tabella

    ''' <summary>
    ''' Excluded from XML serialization. It holds the status of the last operation and starts as
    ''' "NF".
    ''' </summary>
    <XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Encodes the two free-text fields in place. UpdateNet calls it before building the statement
    ''' and calls decode after using the statement, so the two must stay paired.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        Me.nota_prescrizione = mySec.code(Me.nota_prescrizione, False)
        Me.quesito_diagnostico = mySec.code(Me.quesito_diagnostico, False)
    End Sub
    Public Sub decode() Implements INetRecord.decode
        Me.nota_prescrizione = mySec.decode(Me.nota_prescrizione, False)
        Me.quesito_diagnostico = mySec.decode(Me.quesito_diagnostico, False)
    End Sub

#Region "Costructors/Distructors"
    ''' <summary>
    ''' Yes/no style fields default to "N" and the dates default to Now. rc starts as "NF" until a
    ''' read or write succeeds.
    ''' </summary>
    Public Sub New()
        Me.rowguid = System.Guid.Empty
        Me.flag_reddito = "N"
        Me.problema = ""
        Me.a_domicilio = "N"
        Me.nota_prescrizione = ""
        Me.quesito_diagnostico = ""
        Me.suggerita = "N"
        Me.priorita = ""
        Me.data_prescrizione = Now
        Me.inserimento_medico = ""
        Me.aggiornamento_medico = ""
        Me.inserimento_data = Now
        Me.aggiornamento_data = Now
        Me.ultima_sincronizzazione = "01/01/1800"
        Me.tipo_accesso = ""
        Me.categoria_statistica = New Record_Categorie_Statistiche
        Me.rc = "NF"
    End Sub
#End Region

#Region " Codice per i Metodi della Tabella:seltaren_esami_temp_config_alt "

    ''' <summary>
    ''' Fills inserimento_medico from the logged-in user when it is blank, then inserts a skeleton
    ''' row. If that insert returns anything but "OK", the row is left without its other columns and
    ''' that status is returned. Otherwise Update writes the rest and also overwrites the
    ''' aggiornamento fields.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        Dim strSQL As String
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If
        strSQL = "INSERT seltaren_esami_temp_config_alt " &
                    "(rowguid,inserimento_data,inserimento_medico) " &
                " VALUES(" &
                    "'{" & Me.rowguid.ToString() & "}'," &
                    ValidateData.SQLDateTime(Me.inserimento_data) & "," &
                    ValidateData.SQLString(Me.inserimento_medico, 0, True) &
                ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Same skeleton insert as Insert, but with no default for inserimento_medico. It calls
    ''' UpdateNet directly, so the aggiornamento values already on the object are written unchanged.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "INSERT seltaren_esami_temp_config_alt " &
                "(rowguid,inserimento_data,inserimento_medico) " &
            " VALUES(" &
            "'{" & Me.rowguid.ToString() & "}'," &
                ValidateData.SQLDateTime(Me.inserimento_data) & "," &
                ValidateData.SQLString(Me.inserimento_medico, 0, True) &
            ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Stamps the update time and the current user's code before the full rewrite. Insert relies on
    ''' this to set the audit fields for new rows.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Builds one UPDATE that rewrites every column, including rowguid and the inserimento fields,
    ''' from the object's current state. A stale object therefore overwrites newer stored values.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim strInse As String = ""
        ' Example: with Archivio_Rete non-empty, the text fields are encoded and the SET list ends
        ' with ",ultima_sincronizzazione = <now>". With it empty, the text is stored as is and the
        ' sync column is left untouched.
        If DB.Archivio_Rete <> "" Then
            Me.code()
            strInse = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now())
        End If
        ' token_postazione is always cleared on every write.
        Dim strSQL As String =
                          "UPDATE seltaren_esami_temp_config_alt set " &
                                "rowguid = " & ValidateData.SQLGuid(Me.rowguid) & "," &
                                "flag_reddito = " & ValidateData.SQLString(Me.flag_reddito, 0, True) & "," &
                                "problema = " & ValidateData.SQLString(Me.problema, 0, True) & "," &
                                "a_domicilio = " & ValidateData.SQLString(Me.a_domicilio, 0, True) & "," &
                                "nota_prescrizione = " & ValidateData.SQLString(Me.nota_prescrizione, 0, True) & "," &
                                "quesito_diagnostico = " & ValidateData.SQLString(Me.quesito_diagnostico, 0, True) & "," &
                                "suggerita = " & ValidateData.SQLString(Me.suggerita, 0, True) & "," &
                                "priorita = " & ValidateData.SQLString(Me.priorita, 0, True) & "," &
                                "modo_stampa = " & ValidateData.SQLString(Me.modo_stampa, 0, True) & "," &
                                "ordine_stampa = " & ValidateData.SQLString(Me.ordine_stampa, 0, True) & "," &
                                "data_prescrizione = " & ValidateData.SQLDateTime(Me.data_prescrizione) & "," &
                                "tipo_accesso = " & ValidateData.SQLString(Me.tipo_accesso, 0, True) & "," &
                                "da_eseguire_entro = " & CStr(Me.da_eseguire_entro) & "," &
                                "categoria_statistica = " & ValidateData.SQLString(Me.categoria_statistica.descrizione_categoria, 0, True) & "," &
                                "categoria_statistica_codice = " & ValidateData.SQLString(Me.categoria_statistica.codice_categoria, 0, True) & "," &
                                "inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & "," &
                                "inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico, 0, True) & "," &
                                "aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," &
                                "aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," &
                                "token_postazione = ''" &
                                 strInse &
                          " WHERE rowguid = '{" + Me.rowguid.ToString() + "}'"

        ' With return_script, the statement is returned with a trailing ";" and not executed. Both
        ' branches decode again so the caller keeps plain text.
        If return_script = True Then
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If
            Return strSQL + ";"
        Else
            rc = DB.ExecCommand(strSQL)
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Stamps the audit fields first because they become the date and user of the deletion log. The
    ''' row is removed, and a log entry of type tipo_canc (default "AUT") is written only for rows
    ''' synced after creation.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        strSQL = "DELETE FROM seltaren_esami_temp_config_alt  WHERE rowguid = '{" & Me.rowguid.ToString() & "}'"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        ' Example: inserted at 10:00 and synced at 11:00, so a log entry is written. With the
        ' default 1800 sync time, nothing is logged and rc is "OK".
        If Me.ultima_sincronizzazione > Me.inserimento_data Then
            strSQL = "INSERT seltaren_cancellazioni " &
                        "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " &
                    " VALUES(" &
                        ValidateData.SQLString(TableName, 0, True) & "," &
                        ValidateData.SQLGuid(Me.rowguid) & "," &
                        ValidateData.SQLDateTime(Me.aggiornamento_data) & "," &
                        ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," &
                        ValidateData.SQLString(tipo_canc, 0, True) &
                    ")"

            ' If this log insert fails, its status is returned even though the row is already
            ' deleted.
            rc = DB.ExecCommand(strSQL)
        Else
            rc = "OK"
        End If
        Return rc
    End Function

#Region "Read"
    ''' <summary>
    ''' Selects by key. At most one row is expected, and Read uses only the first.
    ''' </summary>
    Public Function ReadByGuid(ByVal guid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_esami_temp_config_alt " &
                                "WHERE rowguid = '{" + guid.ToString() + "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' A getView failure is passed through unchanged. An empty view gives "NF", and otherwise row 0
    ''' is loaded into this object.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then Return rc
        If Dw.Count > 0 Then
            rc = Me.Load_Record(Dw, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
#End Region
    ''' <summary>
    ''' Copies row riga of the view into the fields, and returns "NF" for an empty view.
    ''' ultima_sincronizzazione is loaded too, so the logging decision in Delete uses the stored
    ''' value.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            Me.rowguid = CType(Dw.Item(riga).Item("rowguid"), Global.System.Guid)
            Me.flag_reddito = Dw.getStringValue(riga, "flag_reddito", True)
            Me.problema = Dw.getStringValue(riga, "problema", True)
            Me.nota_prescrizione = Dw.getStringValue(riga, "nota_prescrizione", True)
            Me.quesito_diagnostico = Dw.getStringValue(riga, "quesito_diagnostico", True)
            Me.suggerita = Dw.getStringValue(riga, "suggerita", True)
            Me.priorita = Dw.getStringValue(riga, "priorita", True)
            Me.a_domicilio = Dw.getStringValue(riga, "a_domicilio", True)
            Me.modo_stampa = Dw.getStringValue(riga, "modo_stampa", True)
            Me.ordine_stampa = Dw.getStringValue(riga, "ordine_stampa", True)
            Me.data_prescrizione = Dw.getDateTimeValue(riga, "data_prescrizione")
            Me.tipo_accesso = Dw.getStringValue(riga, "tipo_accesso", True)
            ' A null column reads as whatever getIntegerValue returns, converted to Integer.
            Me.da_eseguire_entro = CInt(Dw.getIntegerValue(riga, "da_eseguire_entro"))
            ' Only the description is passed, together with this record's rowguid. The stored code
            ' column is not read back.
            Me.categoria_statistica.ReadByDescrizione(Dw.getStringValue(riga, "categoria_statistica", True), Me.rowguid, DB)
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' Stored text is encoded only in network archives, so it is decoded only in that case.
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Shallow copy: the clone shares the same categoria_statistica and Security instances with the
    ''' original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone()
    End Function
    ''' <summary>
    ''' Interface entry point for InsertNet that forwards to the public method.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB)
    End Function

    ''' <summary>
    ''' Interface overload that always executes the statement and never returns a script.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False)
    End Function

#End Region


End Class

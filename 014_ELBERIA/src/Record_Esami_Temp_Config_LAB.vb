''' <summary>
''' Holds one row of seltaren_esami_temp_config_lab and persists it through the SQL helper passed in
''' by the caller. Every result is a status string such as "OK" or "NF", which is returned and also
''' kept in rc. A row is created in two steps: Insert or InsertNet writes only the key and insertion
''' fields, then an UPDATE fills every other column. When DB.Archivio_Rete is non-empty, the two
''' note fields go through Security.code before an UPDATE is built and through decode afterwards,
''' and Load_Record decodes them on reading. Delete can also add a log row to
''' seltaren_cancellazioni.
''' </summary>
Public Class Record_Esami_Temp_Config_LAB
    Inherits SerializableData
    Implements INetRecord
    ''' <summary>
    ''' Key used in every WHERE clause; Insert writes it as it stands and never generates one, so
    ''' the caller must assign it first.
    ''' </summary>
    Public Property rowguid As Guid = [Guid].Empty Implements INetRecord.rowguid
    Public Property flag_reddito As String = "N"
    Public Property problema As String = ""
    Public Property a_domicilio As String = "N"
    Public Property nota_prescrizione As String = ""
    Public Property quesito_diagnostico As String = ""
    Public Property suggerita As String = "N"
    Public Property priorita As String = ""
    Public Property modo_stampa As String
    Public Property ordine_stampa As String
    Public Property data_prescrizione As Date = Now
    Public Property inserimento_medico As String = "" Implements INetRecord.inserimento_medico
    Public Property aggiornamento_medico As String = "" Implements INetRecord.aggiornamento_medico
    Public Property inserimento_data As Date = Now Implements INetRecord.inserimento_data
    Public Property aggiornamento_data As Date = Now Implements INetRecord.aggiornamento_data
    ''' <summary>
    ''' UpdateNet stamps the ultima_sincronizzazione column with the current time but does not
    ''' change this property, so it only moves when Load_Record reads the row back.
    ''' </summary>
    Public Property ultima_sincronizzazione As Date = CDate("01/01/1800") Implements INetRecord.ultima_sincronizzazione
    Public Property tipo_accesso As String = ""
    Public Property da_eseguire_entro As Integer
    ''' <summary>
    ''' Only its descrizione_categoria and codice_categoria are written; on load it is refilled by
    ''' looking up the stored description.
    ''' </summary>
    Public Property categoria_statistica As New Record_Categorie_Statistiche

    Public Const TableName As String = "seltaren_esami_temp_config_lab"
    ''' <summary>
    ''' Private property that exposes the TableName constant through the interface.
    ''' </summary>
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName

    <Xml.Serialization.XmlIgnore>
    Public Property rc As String = "NF" Implements INetRecord.rc
    Private mySec As New Security

    ''' <summary>
    ''' Changes the two fields in place, so each call must be matched by one decode, otherwise a
    ''' later UPDATE would code already coded text.
    ''' </summary>
    Public Overloads Sub code() Implements INetRecord.code
        nota_prescrizione = mySec.code(nota_prescrizione, False)
        quesito_diagnostico = mySec.code(quesito_diagnostico, False)
    End Sub
    Public Overloads Sub decode() Implements INetRecord.decode
        nota_prescrizione = mySec.decode(nota_prescrizione, False)
        quesito_diagnostico = mySec.decode(quesito_diagnostico, False)
    End Sub
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Fills inserimento_medico with the current user only when it is blank. It inserts the key row
    ''' and then calls Update, which stamps aggiornamento_data and aggiornamento_medico and writes
    ''' the rest. If the INSERT does not return "OK", that status is returned and no UPDATE runs.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim strSQL As String = "INSERT seltaren_esami_temp_config_lab (rowguid,inserimento_data,inserimento_medico)" & _
                        " VALUES(" & _
                        "'{" & rowguid.ToString & "}'," & _
                        ValidateData.SQLDateTime(inserimento_data) & "," & _
                        ValidateData.SQLString(inserimento_medico, 0, True) & ")"

        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Update(DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Same two-step insert as Insert, but it keeps inserimento_medico and the aggiornamento fields
    ''' exactly as they are on the object and goes straight to UpdateNet.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String = "INSERT seltaren_esami_temp_config_lab (rowguid,inserimento_data,inserimento_medico)" & _
                        " VALUES(" & _
                        "'{" & rowguid.ToString & "}'," & _
                        ValidateData.SQLDateTime(inserimento_data) & "," & _
                        ValidateData.SQLString(inserimento_medico, 0, True) & ")"

        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = UpdateNet(DB, False)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Stamps the update time and the current user on the object before writing, so these values
    ''' reach the database in the same statement.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False)
        Return rc
    End Function
    ''' <summary>
    ''' Interface entry point that always executes the UPDATE rather than returning its text.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function
    ''' <summary>
    ''' With return_script True, the statement is returned with a trailing ";" and not executed;
    ''' otherwise the ExecCommand status is returned. Either way the note fields are decoded again
    ''' afterwards, so the object ends up as it started. token_postazione is always cleared.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, ByVal return_script As Boolean) As String
        Dim strAgg As String = ""
        If DB.Archivio_Rete <> "" Then
            ' Coding happens before the statement is built, so the database receives the coded
            ' text while the object is restored below.
            code()
            strAgg = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim comando As String = "UPDATE seltaren_esami_temp_config_lab set " & _
                    "rowguid = " & ValidateData.SQLGuid(rowguid) & "," &
                    "flag_reddito = " & ValidateData.SQLString(flag_reddito, 0, True) & "," & _
                     "problema = " & ValidateData.SQLString(problema, 0, True) & "," & _
                      "a_domicilio = " & ValidateData.SQLString(a_domicilio, 0, True) & "," & _
                    "nota_prescrizione = " & ValidateData.SQLString(nota_prescrizione, 0, True) & "," & _
                    "quesito_diagnostico = " & ValidateData.SQLString(quesito_diagnostico, 0, True) & "," & _
                    "suggerita = " & ValidateData.SQLString(suggerita, 0, True) & "," & _
                    "priorita = " & ValidateData.SQLString(priorita, 0, True) & "," & _
                      "modo_stampa = " & ValidateData.SQLString(modo_stampa, 0, True) & "," & _
                      "ordine_stampa = " & ValidateData.SQLString(ordine_stampa, 0, True) & "," & _
                    "data_prescrizione = " & ValidateData.SQLDateTime(data_prescrizione) & "," & _
                     "tipo_accesso = " & ValidateData.SQLString(tipo_accesso, 0, True) & "," & _
                     "da_eseguire_entro = " & da_eseguire_entro & "," & _
                     "categoria_statistica = " & ValidateData.SQLString(categoria_statistica.descrizione_categoria, 0, True) & "," & _
                     "categoria_statistica_codice = " & ValidateData.SQLString(categoria_statistica.codice_categoria, 0, True) & "," & _
                    "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," & _
                    "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," & _
                    "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                    "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                     "token_postazione = ''" & _
                    strAgg & _
                    " WHERE rowguid = '{" & rowguid.ToString & "}'"

        If return_script = True Then
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            Return comando & ";"
        Else
            rc = DB.ExecCommand(comando)
            If DB.Archivio_Rete <> "" Then
                decode()
            End If

            Return rc
        End If
    End Function
    ''' <summary>
    ''' Sets the aggiornamento fields first because the log row below records them as the deletion
    ''' time and user. tipo_canc, "AUT" by default, is stored as tipo_cancellazione. A failed DELETE
    ''' returns its status at once.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "DELETE FROM seltaren_esami_temp_config_lab " & _
                                " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        ' Logs the deletion in seltaren_cancellazioni only when the record was synchronised after it
        ' was inserted. The 01/01/1800 default counts as never synchronised, so no log row is
        ' written for it.
        If ultima_sincronizzazione > inserimento_data Then
            strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" & _
                                   " VALUES(" & _
                                   ValidateData.SQLString(TableName, 0, True) & "," & _
                                   ValidateData.SQLGuid(rowguid) & "," & _
                                  ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                                   ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                                    ValidateData.SQLString(tipo_canc, 0, True) & ")"

            rc = DB.ExecCommand(strSQL)
        Else
            ' No log row is needed, and the DELETE already succeeded, so the result is "OK".
            rc = "OK"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Formats the guid in braces to match the key format used by the other statements; returns
    ''' "NF" when no row matches.
    ''' </summary>
    Public Function ReadByGuid(ByVal guid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_esami_temp_config_lab WHERE rowguid = '{" & guid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' getView fills dw. Only the first row is loaded, even if the query returns more.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim dw As myDataView = Nothing

        rc = DB.getView(dw, strSQL, TableName)

        If rc <> "OK" Then
            Return rc
        End If

        If dw.Count > 0 Then
            rc = Load_Record(dw, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' riga must be a valid row index; only an empty view is checked, giving "NF". The note fields
    ''' are decoded last, because the UPDATE path stored them coded.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = CType(Dw(riga)("rowguid"), Guid)
            flag_reddito = Dw.getStringValue(riga, "flag_reddito", True)
            problema = Dw.getStringValue(riga, "problema", True)
            nota_prescrizione = Dw.getStringValue(riga, "nota_prescrizione", True)
            quesito_diagnostico = Dw.getStringValue(riga, "quesito_diagnostico", True)
            suggerita = Dw.getStringValue(riga, "suggerita", True)
            priorita = Dw.getStringValue(riga, "priorita", True)

            a_domicilio = Dw.getStringValue(riga, "a_domicilio", True)
            modo_stampa = Dw.getStringValue(riga, "modo_stampa", True)
            ordine_stampa = Dw.getStringValue(riga, "ordine_stampa", True)
            data_prescrizione = Dw.getDateTimeValue(riga, "data_prescrizione")
            tipo_accesso = Dw.getStringValue(riga, "tipo_accesso", True)
            da_eseguire_entro = Dw.getIntegerValue(riga, "da_eseguire_entro")
            ' The category is fetched again by its stored description, with rowguid passed along;
            ' the categoria_statistica_codice column is not read here.
            categoria_statistica.ReadByDescrizione(Dw.getStringValue(riga, "categoria_statistica", True), rowguid, DB)

            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            If DB.Archivio_Rete <> "" Then
                decode()
            End If

            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc
    End Function
    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy shares the same categoria_statistica and mySec
    ''' instances with the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Adapter that maps the interface's InsertNet onto the public InsertNet.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function
End Class

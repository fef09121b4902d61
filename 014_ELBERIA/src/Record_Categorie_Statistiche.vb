' Maps one row of seltaren_categorie_statistiche, a statistical category attached to a patient
' through codice, and keeps it in step with the database. Insert, InsertNet, Update and UpdateNet
' all build the same statement through getUpsertQuery, run it with DB.ExecCommand, log it through
' log_line.scrivi_log and put the result code in rc. Reads go through Read and then Load_Record.
' Delete also writes a row to seltaren_cancellazioni for synchronisation. originalState holds an
' XML snapshot taken after construction, a load or a successful write, and isDirty compares
' against it. The shared getters build lists, and the prescribable one adds unsaved records for
' category definitions the patient lacks.
Imports System.Xml.Serialization
Imports System.ComponentModel
Public Class Record_Categorie_Statistiche
    Inherits SerializableData
    Implements INetRecord

    ''' <summary>
    ''' The constant is used for getView, logging and the upsert, but Delete, ReadByGuid,
    ''' ReadByDescrizione and get_categorie_statistiche_paziente repeat the table name as literal
    ''' SQL text, so a rename must touch both places.
    ''' </summary>
    Public Const TableName As String = "seltaren_categorie_statistiche"

    ''' <summary>
    ''' Primary key for every read, upsert and delete. The constructor gives it a new Guid, and
    ''' Load_Record overwrites it.
    ''' </summary>
    Public Property rowguid As Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' Holds the patient's Guid: ReadByDescrizione and both shared getters filter this column
    ''' against codice_paziente.
    ''' </summary>
    Public Property codice As Guid
    Public Property codice_categoria As String
    Public Property descrizione_categoria As String
    Public Property data_inizio As Date
    Public Property data_fine As Date
    Public Property bloccata As Boolean
    Public Property da_terzi As Boolean
    Public Property applicabile_in_prescrizione As Boolean
    ''' <summary>
    ''' Created with the object so that setFromDefinition can write attributi_xml straight away;
    ''' Load_Record replaces it with a new instance built from the stored XML string.
    ''' </summary>
    Public Property attributi As New nuovaPrescrizione.attributi_categoria_statistica
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione

    Private ReadOnly Property INetRecord_TableName() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    ''' <summary>
    ''' Result code of the last operation: "OK" on success, "NF" when nothing was found or loaded,
    ''' otherwise whatever the SQL layer returned. XmlIgnore keeps it out of XML serialization.
    ''' </summary>
    <XmlIgnore()> _
    Public Property rc As String Implements INetRecord.rc

    <System.Xml.Serialization.XmlIgnore()> _
    Public Shared uniqueFieldsSet As New List(Of String)(New String() {"codice", _
                                                                       "codice_categoria", _
                                                                       "descrizione_categoria", _
                                                                       "id_arruolamento", _
                                                                       "data_inizio", _
                                                                       "data_fine"})

    Private _myTableName As String = Record_Categorie_Statistiche.TableName
    ''' <summary>
    ''' XML snapshot used by isDirty; it is refreshed only on construction, on Load_Record, and
    ''' after a write that returned "OK".
    ''' </summary>
    Private originalState As String = ""

    Public Sub code() Implements INetRecord.code
    End Sub

    Public Sub decode() Implements INetRecord.decode
    End Sub

    Private mySec As New Security

    ''' <summary>
    ''' The snapshot is taken last, after the defaults are set, so a new record reports isDirty =
    ''' False until a serialized property changes. ultima_sincronizzazione starts at a very old
    ''' date, and rc starts at "NF" because nothing has been loaded.
    ''' </summary>
    Sub New()
        rowguid = Guid.NewGuid
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = #1/1/1800#
        rc = "NF"
        originalState = Me.toXML
    End Sub

    ''' <summary>
    ''' Stamps the audit fields before writing. An inserimento_medico that is already set is kept;
    ''' otherwise it becomes the current user. Both dates are reset to Now. On failure it returns rc
    ''' straight away, without logging or taking a snapshot.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, _
                           Optional ByVal loggable As Boolean = True) As String
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If
        inserimento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        aggiornamento_data = Now
        Dim strSQL = getUpsertQuery(DB)
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else

            ' Snapshot errors are swallowed so that a write that succeeded still returns "OK".
            Try
                originalState = Me.toXML
            Catch ex As Exception

            End Try

            log_line.scrivi_log(Me.inserimento_data, _
                                TableName, _
                                Me.rowguid, _
                                strSQL, _
                                rc, _
                                loggable, _
                                [Global].GB.log_inserts, _
                                [Global].GB.log_inserts_file, _
                                DB)

            Return rc
        End If
    End Function

    ''' <summary>
    ''' Leaves the audit fields as they are, so values that arrive with a record are written
    ''' unchanged. It logs even a failed attempt with the insert flags. On success it runs
    ''' UpdateNet, which executes the same upsert again, logs it as an update, refreshes the
    ''' snapshot and raises the tag event; UpdateNet's code is returned.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, _
                              Optional ByVal loggable As Boolean = True) As String
        Dim strSql As String = getUpsertQuery(DB)
        rc = DB.ExecCommand(strSql)
        log_line.scrivi_log(Me.inserimento_data, _
                            TableName, _
                            Me.rowguid, _
                            strSql, _
                            rc, _
                            loggable, _
                            [Global].GB.log_inserts, _
                            [Global].GB.log_inserts_file, _
                            DB)

        If rc <> "OK" Then
            Return rc
        Else

            rc = UpdateNet(DB, False, loggable)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Only the aggiornamento fields are stamped; the inserimento fields are written as currently
    ''' held.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, _
                           Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function

    ''' <summary>
    ''' With return_script True it returns the SQL followed by ";" without executing, logging,
    ''' snapshotting or raising the event, so statements can be collected into a script. Otherwise
    ''' it logs whatever the outcome, and it raises raiseTagUpdated with codice even when rc is not
    ''' "OK".
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, _
                               Optional return_script As Boolean = False, _
                               Optional ByVal loggable As Boolean = True) As String
        Dim strSql As String = getUpsertQuery(DB)

        If return_script Then
            Return strSql & ";"
        End If
        rc = DB.ExecCommand(strSql)

        log_line.scrivi_log(Me.aggiornamento_data, _
                            TableName, _
                            Me.rowguid, _
                            strSql, _
                            rc, _
                            loggable, _
                            [Global].GB.log_updates, _
                            [Global].GB.log_updates_file, _
                            DB)

        Try
            If rc = "OK" Then
                originalState = Me.toXML
            End If
        Catch ex As Exception

        End Try

        GlobalEvents.raiseTagUpdated(Me.codice)
        Return rc
    End Function

    ''' <summary>
    ''' Interface entry point: tipo_canc defaults to "AUT" and logging is always on.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, _
                           Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)

    End Function

    ''' <summary>
    ''' The aggiornamento fields are stamped first so that the deletion row records who deleted and
    ''' when. If the DELETE fails, it returns before writing to seltaren_cancellazioni and without
    ''' raising the event. Otherwise the returned rc comes from the cancellazioni insert, not from
    ''' the DELETE. The in-memory object keeps all its values.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSql = "DELETE FROM seltaren_categorie_statistiche WHERE rowguid = " & ValidateData.SQLGuid(Me.rowguid)
        rc = DB.ExecCommand(strSql)

        log_line.scrivi_log(Me.aggiornamento_data, _
                            TableName, _
                            Me.rowguid, _
                            strSql, _
                            rc, _
                            loggable, _
                            [Global].GB.log_deletes, _
                            [Global].GB.log_deletes_file, _
                            DB)

        If rc <> "OK" Then
            Return rc
        End If

        'Aggiorna la tabella delle cancellazioni per la sincronizzazione
        strSql = "INSERT seltaren_cancellazioni (tabella, rowguid_cancellato, inserimento_data, inserimento_medico, tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName) & "," & _
                                                                                                                                              ValidateData.SQLGuid(Me.rowguid) & "," & _
                                                                                                                                              ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & _
                                                                                                                                              ValidateData.SQLString(aggiornamento_medico) & "," & _
                                                                                                                                              ValidateData.SQLString(tipo_canc) & ")"
        rc = DB.ExecCommand(strSql)
        GlobalEvents.raiseTagUpdated(Me.codice)
        Return rc
    End Function

    ''' <summary>
    ''' Returns "NF" when no row has this Guid, and leaves the current field values untouched in
    ''' that case.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "Select * FROM seltaren_categorie_statistiche WHERE rowguid = " & ValidateData.SQLGuid(_rowguid)
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Matches description and patient exactly; if several rows match, only the first row of the
    ''' view is loaded.
    ''' </summary>
    Public Function ReadByDescrizione(ByVal descrizione As String, _
                                      ByVal codice_paziente As Guid, _
                                      ByRef DB As SQL) As String
        Dim strSQL As String = "Select * FROM seltaren_categorie_statistiche WHERE " & _
                               "descrizione_categoria = " & ValidateData.SQLString(descrizione) & _
                               " And codice = " & ValidateData.SQLGuid(codice_paziente)
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' A getView error code is passed back unchanged. An empty view gives "NF". Otherwise row 0 is
    ''' loaded, so which duplicate wins depends on the order the view returns.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, _
                          ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Me.Load_Record(Dw, DB)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' The Count check only guards against an empty view; callers must pass riga &lt; Dw.Count.
    ''' Boolean columns are read as integers, and VB's conversion turns any nonzero value into True,
    ''' for example 1 → True and 0 → False.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Int32 = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            Me.rowguid = Dw(riga).Item("rowguid")
            Me.codice = Dw(riga).Item("codice")
            Me.codice_categoria = Dw.getStringValue(riga, "codice_categoria")
            Me.descrizione_categoria = Dw.getStringValue(riga, "descrizione_categoria")
            Me.data_inizio = Dw.getDateTimeValue(riga, "data_inizio")
            Me.data_fine = Dw.getDateTimeValue(riga, "data_fine")
            Me.bloccata = Dw.getIntegerValue(riga, "bloccata")
            Me.da_terzi = Dw.getIntegerValue(riga, "da_terzi")
            Me.applicabile_in_prescrizione = Dw.getIntegerValue(riga, "applicabile_in_prescrizione")
            ' attributi is rebuilt from the raw XML string in the column rather than reusing the
            ' existing object.
            Dim xml As New nuovaPrescrizione.attributi_categoria_statistica()
            xml.attributi_xml = Dw.getStringValue(riga, "attributi")
            Me.attributi = xml
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            If DB.Archivio_Rete <> "" Then
                decode()
            End If

            ' Taking the snapshot after loading makes a freshly read record clean.
            Try
                originalState = Me.toXML
            Catch ex As Exception

            End Try

            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Serializes the whole object on every call and compares it with the snapshot, so it is True
    ''' after any change to a serialized property since the last construction, load or successful
    ''' write.
    ''' </summary>
    <XmlIgnore()> _
    Public ReadOnly Property isDirty() As Boolean
        Get
            Return (originalState <> Me.toXML)
        End Get
    End Property

    ''' <summary>
    ''' Each value is pre-formatted as an SQL literal by ValidateData before being handed to
    ''' query_builder. token_postazione is always written as the empty string literal.
    ''' ultima_sincronizzazione is added, set to Now, only when Archivio_Rete is non-empty, and
    ''' code/decode bracket the field reads in that case.
    ''' </summary>
    Private Function getUpsertQuery(ByVal DB As SQL) As String
        Dim qb As New query_builder()
        If DB.Archivio_Rete <> "" Then
            Me.code()
        End If

        qb.campi.Add("rowguid", ValidateData.SQLGuid(Me.rowguid))
        qb.campi.Add("codice", ValidateData.SQLGuid(Me.codice))
        qb.campi.Add("codice_categoria", ValidateData.SQLString(Me.codice_categoria))
        qb.campi.Add("descrizione_categoria", ValidateData.SQLString(Me.descrizione_categoria))
        qb.campi.Add("data_inizio", ValidateData.SQLDate(Me.data_inizio))
        qb.campi.Add("data_fine", ValidateData.SQLDate(Me.data_fine))
        qb.campi.Add("bloccata", ValidateData.SqlBool(Me.bloccata))
        qb.campi.Add("da_terzi", ValidateData.SqlBool(Me.da_terzi))
        qb.campi.Add("applicabile_in_prescrizione", ValidateData.SqlBool(Me.applicabile_in_prescrizione))
        qb.campi.Add("attributi", ValidateData.SQLString(Me.attributi.attributi_xml))
        qb.campi.Add("aggiornamento_data", ValidateData.SQLDateTime(Me.aggiornamento_data))
        qb.campi.Add("aggiornamento_medico", ValidateData.SQLString(Me.aggiornamento_medico))
        qb.campi.Add("inserimento_data", ValidateData.SQLDateTime(Me.inserimento_data))
        qb.campi.Add("inserimento_medico", ValidateData.SQLString(Me.inserimento_medico))
        qb.campi.Add("token_postazione", "''")

        If DB.Archivio_Rete <> "" Then
            decode()
            qb.campi.Add("ultima_sincronizzazione", ValidateData.SQLDateTime(Now))
            Return qb.upsertQuery(TableName)
        Else
            Return qb.upsertQuery(TableName)
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing, after logging, when the query fails, and an empty list when the patient has
    ''' no rows, so callers must tell these apart. The Load_Record result for each row is not
    ''' checked.
    ''' </summary>
    Public Shared Function get_categorie_statistiche_paziente(ByVal codice_paziente As Guid, _
                                                              ByRef db As SQL) As List(Of Record_Categorie_Statistiche)
        Dim strSQL As String = "SELECT * FROM seltaren_categorie_statistiche WHERE codice = " & ValidateData.SQLGuid(codice_paziente)
        Dim retval As New List(Of Record_Categorie_Statistiche)
        Dim dw As New myDataView
        Dim rc As String
        rc = db.getView(dw, strSQL, TableName)
        If rc = "OK" Then
            For i = 0 To dw.Count - 1
                Dim art As New Record_Categorie_Statistiche
                art.Load_Record(dw, db, i)
                retval.Add(art)
            Next
        Else
            [Global].LogApplicativo.Error("get_categorie_statistiche_paziente" & vbNewLine & rc)
            retval = Nothing
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Unlike the previous getter, a query failure returns at once, so the definition merge below
    ''' never runs on a Nothing list.
    ''' </summary>
    Public Shared Function get_categorie_statistiche_prescrivibili_paziente(ByVal codice_paziente As Guid, _
                                                              ByRef db As SQL) As List(Of Record_Categorie_Statistiche)
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE codice = {1} AND applicabile_in_prescrizione = 1", TableName, ValidateData.SQLGuid(codice_paziente))
        Dim retval As New List(Of Record_Categorie_Statistiche)
        Dim dw As New myDataView
        Dim rc As String
        rc = db.getView(dw, strSQL, TableName)
        If rc = "OK" Then
            For i = 0 To dw.Count - 1
                Dim art As New Record_Categorie_Statistiche
                art.Load_Record(dw, db, i)
                retval.Add(art)
            Next
        Else
            [Global].LogApplicativo.Error("get_categorie_statistiche_prescrivibili_paziente" & vbNewLine & rc)
            retval = Nothing
            Return retval
        End If

        'Lista di tutte le categorie definite nella tabella delle categorie
        Dim categorie As List(Of Record_Tag)
        ' Every prescribable definition whose tag matches no loaded descrizione_categoria is
        ' appended as a new, unsaved record. Example: the patient has "A" stored, and the
        ' definitions are A and B (prescribable) and C (not prescribable); the result is stored A
        ' plus new B, with its own fresh rowguid, codice = Guid.Empty and rc = "NF".
        categorie = Record_Tag.get_categorie_statistiche(db, True)
        For Each c As Record_Tag In categorie
            If c.applicabile_in_prescrizione AndAlso retval.Where(Function(x) x.descrizione_categoria = c.tag).Count = 0 Then
                Dim aggiunta As New Record_Categorie_Statistiche
                aggiunta.setFromDefinition(c)
                retval.Add(aggiunta)
            End If
        Next

        Return retval
    End Function

    ''' <summary>
    ''' Copies only the category definition; rowguid, codice and the audit fields are left as they
    ''' are, so the caller must set codice before saving. Dates are truncated to midnight by .Date.
    ''' The attributi XML is copied as a string into this record's own object rather than sharing
    ''' the definition's object.
    ''' </summary>
    Public Sub setFromDefinition(ByVal definizione As Record_Tag)
        codice_categoria = definizione.codice_categoria
        descrizione_categoria = definizione.tag
        data_inizio = definizione.data_inizio.Date
        data_fine = definizione.data_fine.Date
        attributi.attributi_xml = definizione.attributi.attributi_xml
        bloccata = definizione.bloccata
        da_terzi = definizione.da_terzi
        applicabile_in_prescrizione = definizione.applicabile_in_prescrizione
    End Sub

    ''' <summary>
    ''' MemberwiseClone is shallow: the clone shares the same attributi object and keeps the same
    ''' rowguid, so saving the clone upserts the same row.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Interface overload that always logs.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface overload that executes the statement rather than returning the script, and always
    ''' logs.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False, True)
    End Function
End Class

''' <summary>
''' Holds one row of the seltaren_tags table and writes it back with a single upsert statement built
''' by getUpsertQuery. Insert, InsertNet, Update and UpdateNet all run that statement through
''' DB.ExecCommand and treat the returned string "OK" as success. Reads go through the private Read,
''' which fills the object from the first row of a view by calling Load_Record. Change tracking
''' rests on originalState: the constructor, Load_Record and each successful upsert store the
''' current toXML snapshot, and isDirty compares the object against it. Delete and the shared
''' helpers also work on seltaren_categorie_statistiche rows matched by the tag's text, and record
''' the removals in seltaren_cancellazioni inside XACT_ABORT transactions.
''' </summary>
Public Class Record_Tag
    Inherits SerializableData
    Implements INetRecord
    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property codice_categoria As String '6 caratteri a partire del BDN
    Public Property tag As String
    Public Property data_inizio As DateTime
    Public Property data_fine As DateTime
    Public Property bloccata As Boolean
    Public Property da_terzi As Boolean
    Public Property applicabile_in_prescrizione As Boolean
    ''' <summary>
    ''' Created up front so getUpsertQuery can read attributi.attributi_xml on a new record without
    ''' a null check. Load_Record replaces it with a fresh instance built from the stored XML text.
    ''' </summary>
    Public Property attributi As New nuovaPrescrizione.attributi_categoria_statistica

    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
    Private mySec As Security
    Public Const TableName = "seltaren_tags"
    ''' <summary>
    ''' Exposes the TableName constant through the interface's TableName member.
    ''' </summary>
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    ''' <summary>
    ''' Left out of XML serialization. It holds the outcome string of the last database call: "OK",
    ''' "NF", or whatever other text the call returned.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc
    <Xml.Serialization.XmlIgnore()> Public Shared uniqueFieldsSet As New List(Of String) From {"tag"}

    ''' <summary>
    ''' Called by getUpsertQuery before the field values are read, and by Load_Record after loading,
    ''' but only when DB.Archivio_Rete is not empty.
    ''' </summary>
    Public Sub code() Implements INetRecord.code

    End Sub
    Public Sub decode() Implements INetRecord.decode

    End Sub

#Region "Property"
    ''' <summary>
    ''' Snapshot of toXML taken when the object was last constructed, loaded or successfully
    ''' upserted.
    ''' </summary>
    Private originalState As String = ""
    ''' <summary>
    ''' Serializes the whole object on every read and compares the result with the snapshot, so any
    ''' serialized field that changed makes this True.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public ReadOnly Property isDirty As Boolean
        Get
            Return originalState <> Me.toXML
        End Get
    End Property
#End Region
    ''' <summary>
    ''' rc starts as "NF" until a read or write replaces it. The snapshot is taken last so that a
    ''' freshly constructed record reports isDirty = False.
    ''' </summary>
    Sub New()
        mySec = New Security
        Me.rowguid = Guid.NewGuid()
        Me.tag = ""
        Me.inserimento_medico = ""
        Me.aggiornamento_medico = ""
        Me.inserimento_data = Now()
        Me.aggiornamento_data = Now()
        Me.ultima_sincronizzazione = #1/1/1800#
        Me.rc = "NF"
        originalState = Me.toXML
    End Sub
    ''' <summary>
    ''' Keeps an inserimento_medico that is already set and stamps the current user only when it is
    ''' empty. Both dates are reset to Now. The snapshot and the log are written only when the
    ''' upsert returns "OK"; any other result is returned as it is.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If

        Me.inserimento_data = Now()
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        Me.aggiornamento_data = Now()
        Dim strSQL As String = Me.getUpsertQuery(DB)
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            originalState = toXML
            scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Leaves the audit fields as they are and logs the first upsert whether or not it succeeded.
    ''' On "OK" it calls UpdateNet, which rebuilds and runs the upsert a second time. That second
    ''' call logs under the update settings and raises the tag-definition event.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        Dim strSQL As String = Me.getUpsertQuery(DB)
        rc = DB.ExecCommand(strSQL)
        scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Me.UpdateNet(DB, False, loggable)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Stamps the update date and user, then lets UpdateNet execute the upsert, because
    ''' return_script is left at False.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        Me.aggiornamento_data = Now()
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = Me.UpdateNet(DB,, loggable)
        Return Me.rc
    End Function

    ''' <summary>
    ''' With return_script True it only returns the statement followed by ";" and does not touch the
    ''' database, the log, the snapshot or the event. Otherwise the snapshot is refreshed only on
    ''' "OK", and raiseTagDefinitionUpdated fires whatever the result was.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String = Me.getUpsertQuery(DB)
        If return_script Then
            Return strSQL & ";"
        Else
            rc = DB.ExecCommand(strSQL)
            scrivi_log(Me.aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)

            Try
                If rc = "OK" Then originalState = toXML
            Catch ex As Exception
            End Try
            GlobalEvents.raiseTagDefinitionUpdated(applicabile_in_prescrizione)

            Return rc
        End If

    End Function

    ''' <summary>
    ''' Patient associations are removed first, matched by this tag's text. The tag row is deleted
    ''' only if that step returns "OK"; otherwise rc keeps the helper's error. The definition event
    ''' is raised in both cases. Associations are logged with type 'BAT', while the tag itself uses
    ''' tipo_canc, which defaults to "AUT".
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        Me.aggiornamento_data = Now()
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = Me.delete_associazioni_by_descrizione(Me.tag, Me.aggiornamento_medico, DB)
        If rc = "OK" Then
            Dim strSQL As String
            ' With XACT_ABORT on, an error in either statement rolls back both, so a deleted tag
            ' always has its seltaren_cancellazioni row.
            strSQL = "SET XACT_ABORT ON" & vbCrLf
            strSQL = strSQL & "BEGIN TRANSACTION" & vbCrLf
            strSQL = strSQL & "DELETE FROM seltaren_tags WHERE rowguid = " & ValidateData.SQLGuid(Me.rowguid) & ";" & vbCrLf
            strSQL = strSQL & "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " & _
                "VALUES(" & _
                ValidateData.SQLString(Record_Tag.TableName, 0, True) & "," & _
                ValidateData.SQLGuid(Me.rowguid) & "," & _
                ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & _
                ValidateData.SQLString(Me.aggiornamento_medico, 0, True) & "," & _
                ValidateData.SQLString(tipo_canc, 0, True) & ");" & vbCrLf
            strSQL = strSQL & "COMMIT TRANSACTION"
            rc = DB.ExecCommand(strSQL)
        End If

        GlobalEvents.raiseTagDefinitionUpdated(applicabile_in_prescrizione)
        Return Me.rc
    End Function

    ''' <summary>
    ''' The categoria argument is compared with the tag column. If several rows match, Read loads
    ''' only the first one.
    ''' </summary>
    Public Overloads Function ReadByTag(ByVal categoria As String, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_tags WHERE tag = " & ValidateData.SQLString(categoria, 0, True)
        rc = Me.Read(strSQL, DB)
        Return Me.rc
    End Function

    ''' <summary>
    ''' Matches on codice_categoria. As with the other lookups, only the first matching row is
    ''' loaded.
    ''' </summary>
    Public Overloads Function ReadByCodice(ByVal codice As String, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_tags WHERE codice_categoria = " & ValidateData.SQLString(codice, 0, True)
        rc = Me.Read(strSQL, DB)
        Return Me.rc
    End Function

    Public Overloads Function ReadByGuid(ByVal guid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid

        ' Builds the GUID literal inline, wrapped in braces and quotes, instead of using
        ' ValidateData.SQLGuid.
        Dim strSQL As String = "SELECT * FROM seltaren_tags " & "WHERE rowguid = '{" & guid.ToString & "}'"
        rc = Me.Read(strSQL, DB)
        Return Me.rc

    End Function

    ''' <summary>
    ''' An error from getView is passed back unchanged. An empty result gives "NF" and leaves every
    ''' field as it was. Otherwise row 0 is loaded.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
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
    ''' riga must be less than Dw.Count; the Count check only guards against an empty view. Integer
    ''' columns are assigned to Boolean properties, so VB turns 0 into False and any other value
    ''' into True. The snapshot is taken at the end so that a loaded record starts out not dirty.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            Me.rowguid = CType(Dw.Item(riga)("rowguid"), Guid)
            Me.codice_categoria = Dw.getStringValue(riga, "codice_categoria", True)
            Me.tag = Dw.getStringValue(riga, "tag", True)
            Me.data_inizio = Dw.getDateTimeValue(riga, "data_inizio")
            Me.data_fine = Dw.getDateTimeValue(riga, "data_fine")
            Me.bloccata = Dw.getIntegerValue(riga, "bloccata")
            Me.da_terzi = Dw.getIntegerValue(riga, "da_terzi")
            Me.applicabile_in_prescrizione = Dw.getIntegerValue(riga, "applicabile_in_prescrizione")
            ' A new attributes object is built from the stored XML string instead of updating the
            ' existing one, so instances shared through clone are left alone.
            Dim att As New nuovaPrescrizione.attributi_categoria_statistica
            att.attributi_xml = Dw.getStringValue(riga, "attributi", True)
            Me.attributi = att
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If
            Me.originalState = toXML()
            Me.rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc

    End Function
    ''' <summary>
    ''' code() runs before the field values are read and decode() runs after, so the fields are only
    ''' in coded form while the statement is being built. token_postazione is always written as ''.
    ''' ultima_sincronizzazione is added only for a network archive, and then it gets the current
    ''' time, not the property's value.
    ''' </summary>
    Private Function getUpsertQuery(ByVal DB As SQL) As String
        Dim qb As New query_builder

        If DB.Archivio_Rete <> "" Then
            Me.code()
        End If

        qb.campi.Add("rowguid", ValidateData.SQLGuid(Me.rowguid))
        qb.campi.Add("codice_categoria", ValidateData.SQLString(Me.codice_categoria, 0, True))
        qb.campi.Add("tag", ValidateData.SQLString(Me.tag, 0, True))
        qb.campi.Add("data_inizio", ValidateData.SQLDate(Me.data_inizio))
        qb.campi.Add("data_fine", ValidateData.SQLDate(Me.data_fine))
        qb.campi.Add("bloccata", ValidateData.SqlBool(Me.bloccata))
        qb.campi.Add("da_terzi", ValidateData.SqlBool(Me.da_terzi))
        qb.campi.Add("applicabile_in_prescrizione", ValidateData.SqlBool(Me.applicabile_in_prescrizione))
        qb.campi.Add("attributi", ValidateData.SQLString(Me.attributi.attributi_xml, 0, True))
        qb.campi.Add("aggiornamento_data", ValidateData.SQLDateTime(Me.aggiornamento_data))
        qb.campi.Add("aggiornamento_medico", ValidateData.SQLString(Me.aggiornamento_medico, 0, True))
        qb.campi.Add("inserimento_data", ValidateData.SQLDateTime(Me.inserimento_data))
        qb.campi.Add("inserimento_medico", ValidateData.SQLString(Me.inserimento_medico, 0, True))
        qb.campi.Add("token_postazione", "''")
        If DB.Archivio_Rete <> "" Then
            Me.decode()
            qb.campi.Add("ultima_sincronizzazione", ValidateData.SQLDateTime(Now))
        End If

        ' query_builder turns the collected column/value pairs into one upsert on seltaren_tags,
        ' so the same method serves both inserts and updates.
        Return qb.upsertQuery(Record_Tag.TableName, "", False)

    End Function
#Region "Shared"
    ''' <summary>
    ''' {0} is used both as a quoted literal naming the table and as the table itself, and {3} fixes
    ''' the deletion type to 'BAT'. The INSERT…SELECT runs before the DELETE so that
    ''' seltaren_cancellazioni captures the rowguids that are about to disappear. XACT_ABORT makes a
    ''' failure in either statement roll back both.
    ''' </summary>
    Public Shared Function delete_associazioni_by_descrizione(ByVal descrizione_categoria As String, ByVal aggiornamento_medico As String, ByVal DB As SQL) As String
        Dim strSQL As String = ""
        'questo elimina tutte le associazioni paziente categoria che abbiamo
        strSQL = "SET XACT_ABORT ON" & vbCrLf
        strSQL = strSQL & "BEGIN TRANSACTION" & vbCrLf
        strSQL = strSQL & "INSERT INTO seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " & vbCrLf
        strSQL = strSQL & "SELECT '{0}',rowguid,{1},{2},{3} FROM {0} WHERE descrizione_categoria = {4};" & vbCrLf
        strSQL = strSQL & "DELETE FROM {0} WHERE descrizione_categoria = {4};" & vbCrLf
        strSQL = strSQL & "COMMIT TRANSACTION"
        strSQL = String.Format(strSQL, _
                               "seltaren_categorie_statistiche", _
                               ValidateData.SQLDateTime(Now), _
                               ValidateData.SQLString(aggiornamento_medico, 0, True), _
                               "'BAT'", _
                               ValidateData.SQLString(descrizione_categoria, 0, True))
        Dim rc As String = DB.ExecCommand(strSQL)
        If rc = "OK" Then
            ' Guid.Empty is passed because many association rows may have been removed, not one
            ' identified row.
            GlobalEvents.raiseTagUpdated(Guid.Empty)
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Renames in one transaction: every association row whose descrizione_categoria equals the old
    ''' text, and this record's own row, found by rowguid. The in-memory tag and codice_categoria
    ''' are not changed. Both statements clear token_postazione.
    ''' </summary>
    Public Overloads Function rename(ByVal vecchia_descrizione As String, ByVal nuova_descrizione As String, ByVal nuovo_codice As String, ByVal DB As SQL) As String
        Dim strSQL As String = ""
        strSQL = "SET XACT_ABORT ON" & vbCrLf
        strSQL = strSQL & "BEGIN TRANSACTION" & vbCrLf
        strSQL = strSQL & "UPDATE {0} SET descrizione_categoria = {1}, codice_categoria = {2}, aggiornamento_data = {3}, " & _
            "aggiornamento_medico = {4}, token_postazione = '' WHERE descrizione_categoria = {5};" & vbCrLf
        ' The first statement is formatted on its own before the second is appended, so each
        ' String.Format only sees its own placeholders.
        strSQL = String.Format(strSQL, "seltaren_categorie_statistiche", _
                               ValidateData.SQLString(nuova_descrizione, 0, True), _
                               ValidateData.SQLString(nuovo_codice, 0, True), _
                               ValidateData.SQLDateTime(Now), _
                               ValidateData.SQLString(DB.CodiceFiscaleUtente, 0, True), _
                               ValidateData.SQLString(vecchia_descrizione, 0, True))

        strSQL = strSQL & String.Format("UPDATE {0} SET tag = {1}, codice_categoria = {2}, aggiornamento_data = {3}, " & _
                    "aggiornamento_medico = {4}, token_postazione = '' WHERE rowguid = {5};" & vbCrLf, Record_Tag.TableName, _
                               ValidateData.SQLString(nuova_descrizione, 0, True), _
                               ValidateData.SQLString(nuovo_codice, 0, True), _
                               ValidateData.SQLDateTime(Now), _
                               ValidateData.SQLString(DB.CodiceFiscaleUtente, 0, True), _
                               ValidateData.SQLGuid(rowguid))
        strSQL = strSQL & "COMMIT TRANSACTION"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' Returns -1 after logging when the query fails, 0 when no row comes back, and otherwise the
    ''' COUNT value converted implicitly to Integer.
    ''' </summary>
    Public Shared Function conta_pazienti_associati_by_descrizione(ByVal descrizione_categoria As String, ByVal DB As SQL) As Integer
        Dim strSQL As String = ""
        strSQL = "SELECT COUNT(*) AS pazienti FROM {0} WHERE descrizione_categoria = {1}"
        strSQL = String.Format(strSQL, "seltaren_categorie_statistiche", ValidateData.SQLString(descrizione_categoria, 0, True))
        Dim dt As New DataTable
        Dim rc As String = DB.GetDataTable(dt, strSQL)
        If rc = "OK" Then
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0).Item(0)
            Else
                Return 0
            End If
        Else
            LogApplicativo.Error("conta_pazienti_associati_by_descrizione" & vbCrLf & "errore: " & rc)
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when the read fails, so callers must check for it before use. Otherwise it
    ''' returns one record for each row, in view order. The return code of Load_Record for each row
    ''' is not checked. solo_prescrivibili keeps only the rows with applicabile_in_prescrizione set.
    ''' </summary>
    Public Shared Function get_categorie_statistiche(ByRef db As SQL, ByVal solo_prescrivibili As Boolean) As List(Of Record_Tag)
        Dim strSQL As String = String.Format("SELECT * FROM {0}", TableName)
        Dim categorie_statistiche As New List(Of Record_Tag)
        Dim cs As New myDataView
        Dim rc As String = db.getView(cs, strSQL, TableName)
        If rc = "OK" Then
            For i As Integer = 0 To cs.Count - 1
                Dim r_cat As New Record_Tag
                r_cat.Load_Record(cs, db, i)
                categorie_statistiche.Add(r_cat)
            Next
        Else
            LogApplicativo.Error("get_categorie_statistiche" & vbCrLf & rc)
            categorie_statistiche = Nothing
        End If
        If solo_prescrivibili AndAlso categorie_statistiche IsNot Nothing Then
            Return categorie_statistiche.Where(Function(x) x.applicabile_in_prescrizione = True).ToList
        Else
            Return categorie_statistiche
        End If
    End Function

#End Region

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone and the original share the same attributi
    ''' object until Load_Record replaces it on one of them.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return MemberwiseClone()

    End Function
    ''' <summary>
    ''' Interface entry point that always logs, so it passes loggable = True.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB, True)
    End Function
    ''' <summary>
    ''' Interface entry point that always executes and logs: return_script is False and loggable is
    ''' True.
    ''' </summary>
    Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False, True)
    End Function

End Class

''' <summary>
''' Extends Record_Terapia_Base with group, GE, simplification-decree and narcotic-code fields.
''' These are read from a view only when it has the matching columns.
''' </summary>
Public Class Record_Terapia
    Inherits Record_Terapia_Base

    Public gruppoRicette As String = ""
    Public codice_GE As String = ""
    Public descrizione_GE As String = ""
    Public applicato_decreto_semplificazione As String = "N"

    'DIFFERENTE DA gruppoRicette perchè deve essere un informazione CONDIVISA 
    'tra pazienti e ponte di configurazione!
    Public codice_stupefacente As String = ""

    ''' <summary>
    ''' Rebuilt on every read and calls codici_esenzioni_associabili_farmaco each time. Returns an
    ''' empty dictionary when there is no active patient. Keys are getLinkCode values, and the first
    ''' exemption added for a code wins.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property esenzioni_applicabili As Dictionary(Of String, Record_Esenzione)
        Get
            Dim lista_esenzioni As New Dictionary(Of String, Record_Esenzione)
            If pazienteAttivo Is Nothing Then
                Return lista_esenzioni
            End If

            ' Exemptions that cover Farmaci or Tutti are taken without any expiry or ATC check.
            For Each ese As Record_Esenzione In pazienteAttivo.esenzioni_applicabili.Values.Where(Function(es) es.totale = Record_Esenzione.EnumTipoEsenzioneTotale.Farmaci Or es.totale = Record_Esenzione.EnumTipoEsenzioneTotale.Tutti).ToList
                If Not lista_esenzioni.ContainsKey(ese.getLinkCode) Then lista_esenzioni.Add(ese.getLinkCode, ese)
            Next
            Dim lista_esenzioni_con_codici_esenzione_applicabili As List(Of String) = Record_tab_esenzioni_prestazioni.codici_esenzioni_associabili_farmaco(GB, codice_atc, pazienteAttivo.rowguid)
            For Each ese As Record_Esenzione In pazienteAttivo.esenzioni_applicabili.Values
                ' Drug-only exemptions (SoloFarmaci or SoloFarmaci_Esami) also need an expiry
                ' later than today's date, or exactly 01/01/1800, and their link code must be in
                ' the list returned for this codice_atc. For example, one expiring yesterday is
                ' skipped, while one dated 01/01/1800 passes the date test.
                If ese.totale = Record_Esenzione.EnumTipoEsenzioneTotale.SoloFarmaci Or ese.totale = Record_Esenzione.EnumTipoEsenzioneTotale.SoloFarmaci_Esami Then
                    If Not lista_esenzioni.ContainsKey(ese.getLinkCode) AndAlso (ese.scadenza > Now.ToShortDateString Or ese.scadenza = CDate("01/01/1800")) Then
                        If lista_esenzioni_con_codici_esenzione_applicabili.Contains(ese.getLinkCode) Then
                            lista_esenzioni.Add(ese.getLinkCode, ese)
                        End If
                    End If
                End If
            Next

            Return lista_esenzioni

        End Get
    End Property

    <Xml.Serialization.XmlIgnore()> Public definizione_farmaco As Record_Terapia

    ''' <summary>
    ''' Overloads hides the base Load_Record for calls typed as Record_Terapia. The base fills the
    ''' common fields first. Each extra column is read only if the view contains it, so narrower
    ''' views keep the defaults. codice_stupefacente comes from the column "codiceStupefacente". rc
    ''' is set to "OK" whatever the base call returned.
    ''' </summary>
    Public Overloads Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String

        If Dw.Count > 0 Then
            MyBase.Load_Record(Dw, DB, riga)
            If Dw.Table.Columns.Contains("codice_GE") Then
                Me.codice_GE = Dw.getStringValue(riga, "codice_GE", True)
            End If
            If Dw.Table.Columns.Contains("descrizione_GE") Then
                Me.descrizione_GE = Dw.getStringValue(riga, "descrizione_GE", True)
            End If
            If Dw.Table.Columns.Contains("applicato_decreto_semplificazione") Then
                Me.applicato_decreto_semplificazione = Dw.getStringValue(riga, "applicato_decreto_semplificazione", True)
            End If
            If Dw.Table.Columns.Contains("gruppoRicette") Then
                Me.gruppoRicette = Dw.getStringValue(riga, "gruppoRicette", True)
            End If
            If Dw.Table.Columns.Contains("codiceStupefacente") Then
                Me.codice_stupefacente = Dw.getStringValue(riga, "codiceStupefacente", True)
            End If
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
End Class

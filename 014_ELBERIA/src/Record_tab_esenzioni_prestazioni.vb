' Reads and writes rows of tab_esenzioni_prestazioni, each linking an exemption code (ssn) to a
' service code (dm96) of a given type and region, either generally or for one patient, through the
' public fields of this object. Every write goes through getUpsertQuery, which serializes all
' fields, and every read goes through Read and Load_Record, so the fields are the state shared
' between calls. rc holds the status of the last instance call. AddLink and RemoveLink look up the
' current row before acting, and Delete logs each removal in seltaren_cancellazioni. Shared
' helpers list the exemption codes linked to a test or a drug and build the link codes.
Imports System.Data.SqlClient
''' <summary>
''' Classe di gestione della tabella tab_esenzioni_prestazioni
''' </summary>
Public Class Record_tab_esenzioni_prestazioni
       Inherits SerializableData
       '*** Attributi
       Public rowguid As System.Guid = System.Guid.NewGuid
       ''' <summary>
       ''' Empty for a general link and set for a link that applies to one patient only; AddLink and
       ''' RemoveLink filter on it.
       ''' </summary>
       Public guid_paziente As System.Guid
       Public ssn As String = ""
       Public dm96 As String = ""
       ''' <summary>
       ''' Construction stamps both dates with Now; Load_Record overwrites them with the stored
       ''' values.
       ''' </summary>
       Public aggiornamento_data As DateTime = Now
       Public aggiornamento_medico As String = ""
       Public inserimento_data As DateTime = Now
       Public inserimento_medico As String = ""
       Public tipo As String = ""
       Public attivo As Boolean = True
       Public personalizzata As Boolean = False
       Public codice_regione As String = ""
       ''' <summary>
       ''' Status of the last instance call: "OK", "NF" for no row, "DF" from AddLink for an
       ''' existing link, or a validation or database message. It is kept out of XML serialization.
       ''' </summary>
       <System.Xml.Serialization.XmlIgnore()> Public rc As String = "NF"

       ''' <summary>
       ''' Kinds of link target; GetTipoDB turns each into the short code stored in the tipo column.
       ''' </summary>
       Public Enum EnumCodiciLinkObj
           Problemi = 0
           Farmaci = 1
           EsamiLaboratorio = 2
           EsamiSpecialistici = 3
           EsamiTerapie = 4
           EsamiVisiteSpecialistiche = 5
       End Enum

       ''' <summary>
       ''' Inserisce l'esenzione nella tabella tab_esenzioni_prestazioni
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" in caso di inserimento andato a buon fine</returns>
       Public Function Insert(ByRef DB As SQL) As String
           ' The author comes from the connection user only when it is blank, so a preset author
           ' survives. inserimento_data keeps its value from construction or from the last load.
           If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
           ' Insert, InsertNet, Update and UpdateNet all send this same statement built from every
           ' field; they differ only in which stamps they set beforehand.
           Dim query As String = getUpsertQuery()
           rc = DB.execCommand_SQL(query)
           Return rc
       End Function

       Public Function InsertNet(ByRef DB As SQL) As String
           ' No stamps are touched, so the row is written with exactly the field values the caller
           ' set.
           Dim query As String = getUpsertQuery()
           rc = DB.execCommand_SQL(query)
           Return rc
       End Function

       ''' <summary>
       ''' Aggiorna l'esenzione della tabella tab_esenzioni_prestazioni
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" se in caso di aggiornamento andato a buon fine</returns>
       Public Function Update(ByRef DB As SQL) As String
           ' Only the update stamps are refreshed; the insertion stamps go out unchanged.
           aggiornamento_data = Now
           aggiornamento_medico = DB.CodiceFiscaleUtente
           Dim query As String = getUpsertQuery()
           rc = DB.execCommand_SQL(query)
           Return rc
       End Function

       Public Function UpdateNet(ByRef DB As SQL) As String
           Dim query As String = getUpsertQuery()
           rc = DB.execCommand_SQL(query)
           Return rc
       End Function

       ''' <summary>
       ''' Elimina l'esenzione dalla tabella tab_esenzioni_prestazioni e crea una riga nella tabella delle cancellazioni
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" in caso di cancellazione andata a buon fine</returns>
       Public Function Delete(ByRef DB As SQL) As String
           ' These stamps are not saved on the deleted row. They become the date and author of
           ' the seltaren_cancellazioni entry.
           aggiornamento_data = Now
           aggiornamento_medico = DB.CodiceFiscaleUtente
           ' The delete matches on the in-memory rowguid, so the object must hold a row that was
           ' loaded or saved.
           Dim strSQL As String = "DELETE FROM tab_esenzioni_prestazioni " & _
               " WHERE rowguid = '{" & rowguid.ToString & "}'"
           rc = DB.execCommand_SQL(strSQL)
           ' If the delete fails, no cancellation row is written and the database message is
           ' returned.
           If rc <> "OK" Then Return rc
           '*** Inserisco la riga nella tabella seltaren_cancellazioni
           strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico) VALUES(" & _
               ValidateData.SQLString("tab_esenzioni_prestazioni") & "," & _
               ValidateData.SQLGuid(rowguid) & "," & _
               ValidateData.SQLDateTime(aggiornamento_data) & "," & _
               ValidateData.SQLString(aggiornamento_medico) & ")"
           rc = DB.execCommand_SQL(strSQL)
           Return rc
       End Function

       ''' <summary>
       ''' Legge l'esenzione cercandola per rowguid
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" in caso di lettura andata a buon fine</returns>
       ''' <remarks>Carica la stringa SQL e richiama la funzione di lettura Read</remarks>
       Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String
           ' The guid is wrapped in braces inside the quoted literal. Read loads the first
           ' matching row into this object.
           Dim strSQL As String = "SELECT * FROM tab_esenzioni_prestazioni WHERE rowguid = '{" & _rowguid.ToString & "}'"
           rc = Read(strSQL, DB)
           Return rc
       End Function

       ''' <summary>
       ''' Creates or rewrites the link between Codice_Link and Codice_Prestazione for a type and
       ''' region, either generally (empty guid_paziente) or for one patient. Returns "OK" after
       ''' saving, "DF" when a matching link already exists, a message when a code is blank, or the
       ''' database message.
       ''' </summary>
       Public Function AddLink(ByVal Codice_Link As String, ByVal Codice_Prestazione As String, ByVal mTipo As Record_tab_esenzioni_prestazioni.EnumCodiciLinkObj, ByVal Codice_Regione As String, ByRef DB As SQL, Optional ByVal IsPersonalizzata As String = "S", Optional ByVal guid_paziente As Guid = Nothing, Optional ByVal allow_overwrite As Boolean = False) As String
           Dim tipoDB As String = GetTipoDB(mTipo)

           Dim qb As New query_builder
           ' Codes that are blank or only whitespace stop the call before any query runs.
           If (Trim(Codice_Link) = "" Or Trim(Codice_Prestazione) = "") Then
               rc = "E' necessario specificare il codice dell'esenzione e della prestazione"
               Return rc
           End If
           '************************************************
           '*** Leggo l'esenzione per identificare lo stato
           '*** Cerca prima il livello utente e poi quello generale in caso di riga non trovata
           Dim strSQL As String = "SELECT * FROM tab_esenzioni_prestazioni " & _
           " where ssn = " & ValidateData.SQLString(Codice_Link) & _
           " and dm96 = " & ValidateData.SQLString(Codice_Prestazione) & _
           " and Tipo = " & ValidateData.SQLString(tipoDB) & _
           " and codice_regione= " & ValidateData.SQLString(Codice_Regione)

           ' For a general link, the filter keeps only rows whose patient guid is null or empty.
           If guid_paziente.Equals(System.Guid.Empty) Then
               strSQL = strSQL + " and (guid_paziente IS NULL or guid_paziente = " & ValidateData.SQLString(guid_paziente.ToString) & ")"
           Else
               ' For a patient link, first look for a general row or one for this patient. Finding
               ' either returns "DF" without saving, so a patient link is never added over a
               ' general one. Read loads any found row into this object.
               rc = Read(strSQL + " and (guid_paziente IS NULL or guid_paziente = " & ValidateData.SQLString(guid_paziente.ToString) & ")", DB)
               If rc = "OK" Then
                   rc = "DF"
                   Return rc
               Else
                   strSQL = strSQL + " and guid_paziente = " & ValidateData.SQLGuid(guid_paziente)
               End If
           End If

           ' From here the filter matches only this patient's rows, or in the general case only
           ' rows without a patient.
           If Not guid_paziente.Equals(System.Guid.Empty) Then
               strSQL = strSQL + " and guid_paziente = " & ValidateData.SQLGuid(guid_paziente)
           Else
               strSQL = strSQL + " and (guid_paziente IS NULL or guid_paziente = " & ValidateData.SQLString(guid_paziente.ToString) & ")"
           End If

           ' On "OK" the existing row is loaded, so its rowguid and insertion stamps carry into
           ' the upsert and that row is rewritten. On "NF" the object's current rowguid and stamps
           ' are used. Any other status skips the save and is returned.
           rc = Read(strSQL, DB)
           If rc = "OK" Or rc = "NF" Then
               ' Without allow_overwrite, a found row whose patient guid equals the requested one
               ' returns "DF". With allow_overwrite, the found row is rewritten.
               If rc = "OK" AndAlso Not allow_overwrite Then
                   'già associata a livello paziente
                   If Me.guid_paziente = guid_paziente Then
                       rc = "DF"
                       Return rc
                   End If
               End If
               '*** Compila l'oggetto
               Me.ssn = Codice_Link
               ' Only the service code is trimmed with eTrim; ssn is stored as passed. AddLink
               ' sets no user stamps, so they stay as constructed or as loaded.
               Me.dm96 = [Global].eTrim(Codice_Prestazione)
               Me.tipo = tipoDB
               Me.codice_regione = Codice_Regione
               Me.attivo = True
               ' IsPersonalizzata is a string flag, "S" by default, turned into a boolean by
               ' StringToBool.
               Me.personalizzata = ValidateData.StringToBool(IsPersonalizzata)
               Me.guid_paziente = guid_paziente

               strSQL = getUpsertQuery()

               rc = DB.execCommand_SQL(strSQL)
               ' Only after a general link is saved: fetch the rows for the same codes, type and
               ' region that belong to some patient, and remove them.
               If rc = "OK" AndAlso guid_paziente.Equals(System.Guid.Empty) Then
                   'cancello eventuali vecchi record paziente 
                   strSQL = "SELECT * FROM tab_esenzioni_prestazioni " & _
                       " where ssn = " & ValidateData.SQLString(Codice_Link) & _
                       " and dm96 = " & ValidateData.SQLString(Codice_Prestazione) & _
                       " and Tipo = " & ValidateData.SQLString(tipoDB) & _
                       " and codice_regione= " & ValidateData.SQLString(Codice_Regione) & _
                       " and NOT (guid_paziente IS NULL or guid_paziente = " & ValidateData.SQLString(guid_paziente.ToString) & ")"
                   Dim dw As New myDataView
                   DB.getViewLocal(strSQL, "tab_esenzioni_prestazioni", dw)

                   If Not dw Is Nothing Then
                       ' Each row goes through Delete, so every removal is logged in
                       ' seltaren_cancellazioni. Their results are not checked, and rc still holds the
                       ' upsert result.
                       For i As Integer = 0 To dw.Count - 1
                           ' A separate record is used for each row, so Me keeps the general link
                           ' just saved and each Delete acts on the old row's own rowguid.
                           Dim old_rec As New ELBERIA.Record_tab_esenzioni_prestazioni
                           old_rec.Load_Record(dw, i)
                           old_rec.Delete(DB)
                       Next
                   End If
               End If
           End If
           Return rc

       End Function

       ''' <summary>
       ''' Removes the link that matches the codes, type, region and patient scope. Returns Delete's
       ''' result when a row is found, "NF" when none matches, or the validation or database
       ''' message.
       ''' </summary>
       Public Function RemoveLink(ByVal Codice_Link As String, ByVal Codice_Prestazione As String, ByVal mTipo As Record_tab_esenzioni_prestazioni.EnumCodiciLinkObj, ByVal Codice_Regione As String, ByRef DB As SQL, Optional ByVal IsPersonalizzata As String = "S", Optional ByVal guid_paziente As Guid = Nothing) As String
           Dim tipoDB As String = GetTipoDB(mTipo)

           Dim qb As New query_builder
           If (Trim(Codice_Link) = "" Or Trim(Codice_Prestazione) = "") Then
               rc = "E' necessario specificare il codice dell'esenzione e della prestazione"
               Return rc
           End If
           '************************************************
           '*** Leggo l'esenzione per identificare lo stato
           Dim strSQL As String = "SELECT * FROM tab_esenzioni_prestazioni " & _
           " where ssn = " & ValidateData.SQLString(Codice_Link) & _
           " and dm96 = " & ValidateData.SQLString(Codice_Prestazione) & _
           " and Tipo = " & ValidateData.SQLString(tipoDB) & _
           " and codice_regione= " & ValidateData.SQLString(Codice_Regione)

           ' A general call removes only a row without a patient; a patient call removes only that
           ' patient's row and never the general one.
           If guid_paziente.Equals(System.Guid.Empty) Then
               strSQL = strSQL + " AND (guid_paziente IS NULL or guid_paziente = " & ValidateData.SQLString(guid_paziente.ToString) & ")"
           Else
               strSQL = strSQL + " AND guid_paziente = " & ValidateData.SQLGuid(guid_paziente)
           End If

           ' Read loads the first match so that Delete targets its rowguid; only that one row is
           ' removed.
           rc = Read(strSQL, DB)
           If rc = "OK" Then
               '*** Elimino
               rc = Delete(DB)
               Return rc
           End If
           Return rc
       End Function

       ''' <summary>
       ''' Carica la query di lettura dell'esenzione
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" in caso di lettura andata a buon fine</returns>
       Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
           Dim dw As myDataView = Nothing
           rc = DB.getViewLocal(strSQL, "tab_esenzioni_prestazioni", dw)
           ' When the query fails, the database message is returned and the fields are left as
           ' they were.
           If rc <> "OK" Then Return rc
           If dw.Count > 0 Then
               rc = Load_Record(dw)
           Else
               ' When no row matches, the fields keep their previous values and only rc becomes
               ' "NF".
               rc = "NF"
           End If
           Return rc
       End Function

       ''' <summary>
       ''' Copies row riga of the view into the fields. Only whether the view is empty is checked,
       ''' so riga must be below Dw.Count; AddLink passes each index of its loop.
       ''' </summary>
       Public Function Load_Record(ByVal Dw As myDataView, Optional ByVal riga As Integer = 0) As String
           If Dw.Count > 0 Then
               ' rowguid is taken straight from the row, while the other columns go through the
               ' view's typed getters.
               rowguid = Dw(riga)("rowguid")
               guid_paziente = Dw.getGuidValue(riga, "guid_paziente")
               ssn = Dw.getStringValue(riga, "ssn")
               dm96 = Dw.getStringValue(riga, "dm96")
               tipo = Dw.getStringValue(riga, "tipo")
               ' attivo and personalizzata are stored as strings and turned into booleans by
               ' StringToBool, the reverse of the BoolToString used in getUpsertQuery.
               attivo = ValidateData.StringToBool(Dw.getStringValue(riga, "attivo"))
               personalizzata = ValidateData.StringToBool(Dw.getStringValue(riga, "personalizzata"))
               codice_regione = Dw.getStringValue(riga, "codice_regione")
               aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
               aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
               inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
               inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")

               rc = "OK"
           Else
               rc = "NF"
           End If
           Return rc
       End Function

       ''' <summary>
       ''' Builds one upsert statement from every field, with the column names added to qb.campi.
       ''' ValidateData formats each value as an SQL literal, and booleans go through BoolToString
       ''' before SQLString.
       ''' </summary>
       Private Function getUpsertQuery() As String
           Dim qb As New query_builder

           qb.campi.Add("rowguid", ValidateData.SQLGuid(rowguid))
           qb.campi.Add("guid_paziente", ValidateData.SQLGuid(guid_paziente))
           qb.campi.Add("ssn", ValidateData.SQLString(ssn))
           qb.campi.Add("dm96", ValidateData.SQLString(dm96))
           qb.campi.Add("tipo", ValidateData.SQLString(tipo))
           qb.campi.Add("attivo", ValidateData.SQLString(ValidateData.BoolToString(attivo)))
           qb.campi.Add("personalizzata", ValidateData.SQLString(ValidateData.BoolToString(personalizzata)))
           qb.campi.Add("codice_regione", ValidateData.SQLString(codice_regione))
           qb.campi.Add("aggiornamento_data", ValidateData.SQLDateTime(aggiornamento_data))
           qb.campi.Add("aggiornamento_medico", ValidateData.SQLString(aggiornamento_medico))
           qb.campi.Add("inserimento_data", ValidateData.SQLDateTime(inserimento_data))
           qb.campi.Add("inserimento_medico", ValidateData.SQLString(inserimento_medico))

           Return qb.upsertQuery("tab_esenzioni_prestazioni")
       End Function

       ''' <summary>
       ''' AddLink and RemoveLink both store and filter by this code, so changing a mapping stops
       ''' them from finding existing rows. A value outside the enum gives an empty string.
       ''' </summary>
       Private Function GetTipoDB(ByVal mTipo As Record_tab_esenzioni_prestazioni.EnumCodiciLinkObj) As String
           Select Case mTipo
               Case Record_tab_esenzioni_prestazioni.EnumCodiciLinkObj.Problemi
                   Return "P"
               Case Record_tab_esenzioni_prestazioni.EnumCodiciLinkObj.EsamiLaboratorio
                   Return "EL"
               Case Record_tab_esenzioni_prestazioni.EnumCodiciLinkObj.EsamiSpecialistici
                   Return "ES"
               Case Record_tab_esenzioni_prestazioni.EnumCodiciLinkObj.Farmaci
                   Return "FA"
               Case Record_tab_esenzioni_prestazioni.EnumCodiciLinkObj.EsamiTerapie
                   Return "ET"
               Case Record_tab_esenzioni_prestazioni.EnumCodiciLinkObj.EsamiVisiteSpecialistiche
                   Return "VS"
               Case Else
                   Return ""
           End Select
       End Function

       ''' <summary>
       ''' ritorna i codici delle esenzioni associabili agli esami tramite il codice dm96
       ''' </summary>
       Public Shared Function codici_esenzioni_associabili_esame(ByRef oGB As Data_Global, ByVal dm96 As String, Optional ByVal guid_paziente As Nullable(Of Guid) = Nothing) As List(Of String)
           Dim dt As New DataTable
           ' Distinct exemption codes linked to the dm96 code, limited to rows that are active or
           ' unset and whose region is null, blank or the holder's Regione3.
           Dim query As String = "SELECT DISTINCT ssn FROM tab_esenzioni_prestazioni WHERE dm96 = " & ValidateData.SQLString(dm96) & " and (codice_regione is null or codice_regione = '' or codice_regione = " & ValidateData.SQLString(GB.obj_Titolare.Regione3) & ") and (attivo = 'S' or attivo IS null)"
           ' With a patient, both general rows and that patient's rows count; without one, only
           ' general rows count.
           If guid_paziente.HasValue Then
               query = query & " AND (guid_paziente IS null or guid_paziente = " & ValidateData.SQLString(guid_paziente.Value.ToString) & ")"
           Else
               query = query & " AND guid_paziente IS null"
           End If
           Dim rc As String = oGB.MyDB.GetDataTable_sql(dt, query)

           Dim codici As New List(Of String)
           If rc = "OK" Then
               ' Codes are trimmed with eTrim and blank codes are dropped.
               codici = (From x As DataRow In dt.Rows() Where [Global].eTrim(x("ssn")) <> "" Select [Global].eTrim(x("ssn"))).ToList
               If codici.Count > 0 Then
                   Return codici
               End If
           End If

           ' A failed query and a query with no matches both return an empty list, so callers
           ' cannot tell them apart.
           Return New List(Of String)
       End Function

       ''' <summary>
       ''' ritorna i codici delle esenzioni associabili ai farmaci tramite il codice ATC 
       ''' </summary>
       ''' <param name="codice_ATC">il codice ATC, ogni suo livello viene cercato</param>
       Public Shared Function codici_esenzioni_associabili_farmaco(ByRef oGB As Data_Global, ByVal codice_ATC As String, Optional ByVal guid_paziente As Nullable(Of Guid) = Nothing) As List(Of String)
           Dim dt As New DataTable
           Dim query As String = ""

           '*** Estraggo un elenco ad ogni livello
           Dim codici_atc As New List(Of String)
           ' Every prefix of the code is a candidate, so a link stored at a higher level applies
           ' to every code under it. For "ABC" the list is "A", "AB", "ABC", joined as quoted
           ' literals for the IN clause.
           For i As Integer = 1 To codice_ATC.Length
               codici_atc.Add(codice_ATC.Substring(0, i))
           Next
           For Each mAtc As String In codici_atc
               If query.Length > 0 Then
                   query = query & ", "
               End If
               query = query & ValidateData.SQLString(mAtc)
           Next

           ' The region, active and patient filters are the same as in the test lookup, but dm96
           ' may match any prefix.
           query = "SELECT DISTINCT ssn FROM tab_esenzioni_prestazioni WHERE dm96 IN (" & query & ") and (codice_regione is null or codice_regione = '' or codice_regione = " & ValidateData.SQLString(GB.obj_Titolare.Regione3) & ") and (attivo = 'S' or attivo IS null)"
           If guid_paziente.HasValue Then
               query = query & " AND (guid_paziente IS null or guid_paziente = " & ValidateData.SQLString(guid_paziente.Value.ToString) & ")"
           Else
               query = query & " AND guid_paziente IS null"
           End If
           Dim rc As String = oGB.MyDB.GetDataTable_sql(dt, query)

           Dim codici As New List(Of String)
           If rc = "OK" Then
               codici = (From x As DataRow In dt.Rows() Where [Global].eTrim(x("ssn")) <> "" Select [Global].eTrim(x("ssn"))).ToList
               If codici.Count > 0 Then
                   Return codici
               End If
           End If

           Return New List(Of String)
       End Function

       ''' <summary>
       ''' Builds the link code stored in ssn. For database code "X" and cim "12" the result is
       ''' "X.12"; for "X" with a blank cim it is "X". With an empty database code, the SSN code is
       ''' returned whatever cim is.
       ''' </summary>
       Public Shared Function getLinkCode(ByVal codice_banca_dati As String, ByVal codice_cim As String, ByVal codice_ssn As String) As String
           If codice_banca_dati <> "" Then
               If [Global].eTrim(codice_cim) <> "" Then
                   Return codice_banca_dati & "." & codice_cim
               Else
                   Return codice_banca_dati
               End If
           Else
               Return codice_ssn
           End If
       End Function
       ''' <summary>
       ''' These overloads apply the same rule to three record types; Record_Esenzione supplies
       ''' codice_ssn where the other two supply ssn.
       ''' </summary>
       Public Shared Function getLinkCode(ByVal esenzione As ELBERIA.Record_Esenzione_Base) As String
           Return getLinkCode(esenzione.codice_banca_dati, esenzione.cim, esenzione.ssn)
       End Function
       Public Shared Function getLinkCode(ByVal esenzione As ELBERIA.Record_Esenzione) As String
           Return getLinkCode(esenzione.codice_banca_dati, esenzione.cim, esenzione.codice_ssn)
       End Function
       Public Shared Function getLinkCode(ByVal esenzione As ELBERIA.Record_tab_esenzioni) As String
           Return getLinkCode(esenzione.codice_banca_dati, esenzione.cim, esenzione.ssn)
       End Function

   End Class

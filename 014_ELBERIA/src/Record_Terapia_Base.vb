''' <summary>
''' Represents one prescription-therapy row of the seltaren_ricette_temp table as an
''' XML-serializable object and reads, inserts, updates and deletes that row with SQL text built
''' from its properties. Reads go through a private Read that calls getView, and then Load_Record
''' fills every property from the first row. Writes go from Insert or InsertNet, which first create
''' a minimal row keyed by rowguid, to UpdateNet, which writes every column. When DB.Archivio_Rete
''' is non-empty, a fixed set of string fields is passed through code before the SQL is built and
''' through decode after loading or writing, so the in-memory values stay in decoded form. Status
''' strings such as "OK" and "NF" are kept in rc and returned by every database method.
''' </summary>
Public MustInherit Class Record_Terapia_Base
    Inherits SerializableData
    Implements INetRecord
    ''' <summary>
    ''' Read and Delete use this constant, and so does the interface TableName, but the INSERT,
    ''' UPDATE, DELETE and SELECT strings spell the table name literally, so changing only this
    ''' constant does not redirect those queries.
    ''' </summary>
    Public Const Tablename As String = "seltaren_ricette_temp"

    'Campi che identificano il record
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' Grouping key shared by several rows: ReadByCodice and ReadByAic filter on it, and
    ''' Load_Record passes it to the statistical-category lookup.
    ''' </summary>
    Public Property codice As System.Guid
    'Campi dati
    Public Property pezzi As Integer
    Public Property nome As String
    Public Property dosaggio As String
    Public Property ssn As String
    Public Property nota_cuf As String
    Public Property dose_fissa As Integer
    Public Property esenzione As String
    Public Property esenzione_numero_patologia As String
    Public Property esenzione_numero_reddito As String
    Public Property esenzione_numero_invalidita As String
    Public Property esenzione_reddito As String
    Public Property esenzione_altre As String
    Public Property caselle_a_disposizione_regione As String
    Public Property campo_tipo_ricetta As String
    Public Property pezzi_per_ricetta As Integer
    Public Property multiprescrivibile As Boolean
    Public Property prezzo As Double
    Public Property prezzo_riferimento As Double
    Public Property ricettario As String
    Public Property codice_icd As String
    Public Property suggerita As String
    Public Property da_stampare As String
    Public Property codice_aic As String
    Public Property codice_reg As String
    Public Property codice_atc As String
    Public Property nota_reg As String
    Public Property codice_principio As String
    Public Property ripetibile As String
    Public Property terapia_abituale As String
    Public Property regime_ssn As String
    Public Property non_sostituibile As String
    Public Property nota_non_sostituibile As String
    Public Property nota_non_sostituibile_codice As String
    Public Property prescrivibilita As String
    Public Property tipo_ricetta As String
    Public Property particolare As String
    Public Property dematerializzata As String
    Public Property nota_farmaco As String
    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
    Public Property blocca As String
    Public Property efficacia As String
    Public Property modo_stampa As Integer
    Public Property categoria_statistica As Record_Categorie_Statistiche
    Public Property meta_dati As MetaDatiPrescrizione

#Region " INetRecord Interface "
    ''' <summary>
    ''' Exposes the shared constant through the interface, so code that only holds an INetRecord
    ''' still sees seltaren_ricette_temp.
    ''' </summary>
    Private ReadOnly Property myTableName As String = Tablename Implements INetRecord.TableName

    ''' <summary>
    ''' Excluded from XML so a serialized record does not carry the status string of the last
    ''' database call.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' The printable flag is encoded inside esenzione_numero_patologia itself: a value wrapped in
    ''' square brackets means "do not print". Example: "123" reads True; setting False stores
    ''' "[123]", which reads False; setting True again strips it back to "123". An empty number
    ''' always reads False and stays empty on either set.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property esenzione_stampa_patologia() As Boolean
        Get
            If esenzione_numero_patologia = "" OrElse (esenzione_numero_patologia.StartsWith("[") And esenzione_numero_patologia.EndsWith("]")) Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Strips any existing brackets first, so repeated sets never nest them ("[123]" set to
            ' False stays "[123]", not "[[123]]").
            Dim num As String = esenzione_numero_patologia.TrimStart("["c).TrimEnd("]"c)
            ' An empty number is never wrapped, so "" cannot become "[]".
            If value Or num = "" Then
                esenzione_numero_patologia = num
            Else
                esenzione_numero_patologia = "[" & num & "]"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same bracket convention as esenzione_stampa_patologia, applied to esenzione_numero_reddito;
    ''' example: "E01" reads True, and setting False stores "[E01]".
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property esenzione_stampa_reddito() As Boolean
        Get
            If esenzione_numero_reddito = "" OrElse (esenzione_numero_reddito.StartsWith("[") And esenzione_numero_reddito.EndsWith("]")) Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            Dim num As String = esenzione_numero_reddito.TrimStart("["c).TrimEnd("]"c)
            If value Or num = "" Then
                esenzione_numero_reddito = num
            Else
                esenzione_numero_reddito = "[" & num & "]"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same bracket convention applied to esenzione_numero_invalidita; the getter has no
    ''' parentheses around the And, but OrElse binds more loosely, so it behaves like the two
    ''' properties above.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property esenzione_stampa_invalidita() As Boolean
        Get
            If esenzione_numero_invalidita = "" OrElse esenzione_numero_invalidita.StartsWith("[") And esenzione_numero_invalidita.EndsWith("]") Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            Dim num As String = esenzione_numero_invalidita.TrimStart("["c).TrimEnd("]"c)
            If value Or num = "" Then
                esenzione_numero_invalidita = num
            Else
                esenzione_numero_invalidita = "[" & num & "]"
            End If
        End Set
    End Property

#End Region

#Region "Metodi di sessione (aggiunti da ME)"
    ''' <summary>
    ''' Created in the constructor and used by code and decode. clone copies this reference rather
    ''' than a new instance.
    ''' </summary>
    Private mySec As Security

    ''' <summary>
    ''' Values follow declaration order: Yes = 0, No = 1, NotSet = 2. The integer is what is stored
    ''' in the metadata, so reordering these members changes how stored records are read back.
    ''' </summary>
    Public Enum ApplyTDL
        Yes
        No
        NotSet
    End Enum
    ''' <summary>
    ''' Stored in meta_dati under the ApplicazioneTDL group with key "Applicare" rather than in its
    ''' own column, so it reaches the database only through the meta_dati XML written by UpdateNet.
    ''' </summary>
    Public Property ApplicazioneTDL As ApplyTDL
        Get
            If meta_dati.ContainsKey(MetaDatiPrescrizione.tipiMetaDati.ApplicazioneTDL, "Applicare") Then
                Try
                    ' The stored text is parsed back to the enum; for example "1" gives No. A
                    ' non-numeric value makes CInt throw, and the Catch below turns that into
                    ' NotSet.
                    Return CType(CInt(meta_dati.GetValore(MetaDatiPrescrizione.tipiMetaDati.ApplicazioneTDL, "Applicare")), ApplyTDL)
                Catch ex As Exception
                    Return ApplyTDL.NotSet
                End Try
            Else
                Return ApplyTDL.NotSet
            End If
        End Get
        Set(ByVal value As ApplyTDL)
            ' NotSet is represented by the absence of the entry: the whole ApplicazioneTDL group
            ' is removed instead of storing "2".
            If value = ApplyTDL.NotSet Then
                If meta_dati.ContainsKey(MetaDatiPrescrizione.tipiMetaDati.ApplicazioneTDL, "Applicare") Then
                    meta_dati.RimuoviGruppo(MetaDatiPrescrizione.tipiMetaDati.ApplicazioneTDL)
                End If
            Else
                ' Stores the enum as its integer text, so Yes is stored as "0" and No as "1".
                meta_dati.Aggiungi(MetaDatiPrescrizione.tipiMetaDati.ApplicazioneTDL, "Applicare", CStr(CInt(value)), Nothing, False)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets defaults so that a new record can be written by UpdateNet without null strings.
    ''' Flag-like fields use "S"/"N" text; pezzi starts at 1 and pezzi_per_ricetta at 2.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mySec = New Security
        ' Every new instance gets a unique key, so Insert can run without the caller assigning
        ' one.
        rowguid = System.Guid.NewGuid
        codice = System.Guid.Empty
        pezzi = 1
        nome = ""
        dosaggio = ""
        ssn = ""
        nota_cuf = ""
        dose_fissa = 0
        esenzione = ""
        esenzione_numero_patologia = ""
        esenzione_numero_reddito = ""
        esenzione_numero_invalidita = ""
        esenzione_reddito = "N"
        esenzione_altre = "N"
        caselle_a_disposizione_regione = ""
        campo_tipo_ricetta = ""
        pezzi_per_ricetta = 2
        multiprescrivibile = False
        prezzo = 0.0#
        prezzo_riferimento = 0.0#
        ricettario = "S"
        codice_icd = ""
        suggerita = "N"
        da_stampare = "S"
        codice_aic = ""
        codice_reg = ""
        codice_atc = ""
        nota_reg = ""
        codice_principio = ""
        ripetibile = "N"
        terapia_abituale = "N"
        regime_ssn = ""
        prescrivibilita = ""
        tipo_ricetta = ""
        particolare = ""
        non_sostituibile = "N"
        nota_non_sostituibile = ""
        nota_non_sostituibile_codice = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        ' Both timestamps start at construction time; Insert sends inserimento_data as it is,
        ' while Update replaces aggiornamento_data with the current time.
        inserimento_data = Now
        aggiornamento_data = Now
        blocca = "N"
        efficacia = ""
        ' A fixed far-past value, earlier than any inserimento_data set by Now, so Delete treats a
        ' record that was never synchronized as not needing a deletion row.
        ultima_sincronizzazione = CDate("01/01/1800")
        modo_stampa = 0
        dematerializzata = "N"
        nota_farmaco = ""
        ' Both objects are created here so that UpdateNet and Load_Record can dereference them
        ' without null checks.
        categoria_statistica = New Record_Categorie_Statistiche
        meta_dati = New MetaDatiPrescrizione
        ' A fresh instance reports "NF" until a read or write sets rc.
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Passes 18 string fields through mySec.code in place. Fields not listed here, such as
    ''' esenzione_reddito, ricettario or nota_non_sostituibile, are written unchanged. The list in
    ''' decode must stay identical, or a field would be coded without ever being decoded, or the
    ''' other way round.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        nome = mySec.code(nome, False)
        dosaggio = mySec.code(dosaggio, False)
        ssn = mySec.code(ssn, False)
        nota_cuf = mySec.code(nota_cuf, False)
        esenzione = mySec.code(esenzione, False)
        esenzione_numero_invalidita = mySec.code(esenzione_numero_invalidita, False)
        esenzione_numero_patologia = mySec.code(esenzione_numero_patologia, False)
        esenzione_numero_reddito = mySec.code(esenzione_numero_reddito, False)
        caselle_a_disposizione_regione = mySec.code(caselle_a_disposizione_regione, False)
        codice_icd = mySec.code(codice_icd, False)
        codice_aic = mySec.code(codice_aic, False)
        codice_reg = mySec.code(codice_reg, False)
        codice_atc = mySec.code(codice_atc, False)
        nota_reg = mySec.code(nota_reg, False)
        codice_principio = mySec.code(codice_principio, False)
        tipo_ricetta = mySec.code(tipo_ricetta, False)
        regime_ssn = mySec.code(regime_ssn, False)
        nota_farmaco = mySec.code(nota_farmaco, False)
    End Sub
    ''' <summary>
    ''' Reverses code on exactly the same fields. Load_Record and UpdateNet call it only when
    ''' DB.Archivio_Rete is non-empty, matching when code was applied.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        nome = mySec.decode(nome, False)
        dosaggio = mySec.decode(dosaggio, False)
        ssn = mySec.decode(ssn, False)
        nota_cuf = mySec.decode(nota_cuf, False)
        esenzione = mySec.decode(esenzione, False)
        esenzione_numero_invalidita = mySec.decode(esenzione_numero_invalidita, False)
        esenzione_numero_patologia = mySec.decode(esenzione_numero_patologia, False)
        esenzione_numero_reddito = mySec.decode(esenzione_numero_reddito, False)
        caselle_a_disposizione_regione = mySec.decode(caselle_a_disposizione_regione, False)
        codice_icd = mySec.decode(codice_icd, False)
        codice_aic = mySec.decode(codice_aic, False)
        codice_reg = mySec.decode(codice_reg, False)
        codice_atc = mySec.decode(codice_atc, False)
        nota_reg = mySec.decode(nota_reg, False)
        codice_principio = mySec.decode(codice_principio, False)
        tipo_ricetta = mySec.decode(tipo_ricetta, False)
        regime_ssn = mySec.decode(regime_ssn, False)
        nota_farmaco = mySec.decode(nota_farmaco, False)
    End Sub

    ''' <summary>
    ''' Two-step insert: it creates a row holding only rowguid and the insertion stamp, then calls
    ''' Update to write every other column. If the first statement fails, its status is returned and
    ''' Update is not called. If the update fails, the minimal row stays in the table.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        ' Fills the author from the logged-in user only when none is set, so a caller-provided
        ' inserimento_medico is kept.
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim strSQL As String
        strSQL = "INSERT seltaren_ricette_temp (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            ' Going through Update rather than UpdateNet also stamps aggiornamento_data and
            ' aggiornamento_medico with the current time and user.
            rc = Update(DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Same two-step insert as Insert, but it neither fills inserimento_medico nor touches the
    ''' aggiornamento stamps. The values already on the object are written as they are, which keeps
    ''' the authorship of a record received from elsewhere.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "INSERT seltaren_ricette_temp (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = UpdateNet(DB, False)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Stamps the update time and user, then delegates. Because these are set before UpdateNet
    ''' builds the SQL, they are written in the same statement.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Builds one UPDATE covering every data column, keyed by rowguid. With return_script True it
    ''' returns the statement ending in ";" instead of running it, so several records can be batched
    ''' by the caller.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim tmp_sinc As String = ""
        ' In network mode the fields are coded before the SQL is built, so the coded text is what
        ' reaches the database. ultima_sincronizzazione is also set to the current time in SQL,
        ' but the in-memory property is not changed.
        If DB.Archivio_Rete <> "" Then
            code()
            tmp_sinc = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        ' Must run before meta_dati.XML is read below: a record not meant for printing loses its
        ' ApplicazioneTDL entry in the same write.
        If Me.da_stampare = "N" Then
            Me.ApplicazioneTDL = ApplyTDL.NotSet
        End If

        Dim strSQL As String
        ' categoria_statistica is written as two columns, description and code, while Load_Record
        ' reloads it by looking up the description together with codice. token_postazione is
        ' always reset to an empty string on every update.
        strSQL = "UPDATE seltaren_ricette_temp set codice = " & ValidateData.SQLGuid(codice)
        strSQL = strSQL & _
            ",pezzi = " & ValidateData.SQLInteger(pezzi) & _
            ",nome = " & ValidateData.SQLString(nome, 0, True) & _
            ",dosaggio = " & ValidateData.SQLString(dosaggio, 0, True) & _
            ",ssn = " & ValidateData.SQLString(ssn, 0, True) & _
            ",nota_cuf = " & ValidateData.SQLString(nota_cuf, 0, True) & _
            ",dose_fissa = " & ValidateData.SQLInteger(dose_fissa) & _
            ",esenzione = " & ValidateData.SQLString(esenzione, 0, True) & _
            ",esenzione_numero_reddito = " & ValidateData.SQLString(esenzione_numero_reddito, 0, True) & _
            ",esenzione_numero_patologia = " & ValidateData.SQLString(esenzione_numero_patologia, 0, True) & _
            ",esenzione_numero_invalidita = " & ValidateData.SQLString(esenzione_numero_invalidita, 0, True) & _
            ",esenzione_reddito = " & ValidateData.SQLString(esenzione_reddito, 0, True) & _
            ",esenzione_altre = " & ValidateData.SQLString(esenzione_altre, 0, True) & _
            ",caselle_a_disposizione_regione = " & ValidateData.SQLString(caselle_a_disposizione_regione, 0, True) & _
            ",campo_tipo_ricetta = " & ValidateData.SQLString(campo_tipo_ricetta, 0, True) & _
            ",pezzi_per_ricetta = " & ValidateData.SQLInteger(pezzi_per_ricetta) & _
            ",prezzo = " & ValidateData.SQLDouble(prezzo) & _
            ",prezzo_riferimento = " & ValidateData.SQLDouble(prezzo_riferimento) & _
            ",non_sostituibile = " & ValidateData.SQLString(non_sostituibile, 0, True) & _
            ",nota_non_sostituibile = " & ValidateData.SQLString(nota_non_sostituibile, 0, True) & _
            ",nota_non_sostituibile_codice = " & ValidateData.SQLString(nota_non_sostituibile_codice, 0, True) & _
            ",ricettario = " & ValidateData.SQLString(ricettario, 0, True) & _
            ",codice_icd = " & ValidateData.SQLString(codice_icd, 0, True) & _
            ",suggerita = " & ValidateData.SQLString(suggerita, 0, True) & _
            ",da_stampare = " & ValidateData.SQLString(da_stampare, 0, True) & _
            ",codice_aic = " & ValidateData.SQLString(codice_aic, 0, True) & _
            ",codice_reg = " & ValidateData.SQLString(codice_reg, 0, True) & _
            ",codice_atc = " & ValidateData.SQLString(codice_atc, 0, True) & _
            ",nota_reg = " & ValidateData.SQLString(nota_reg, 0, True) & _
            ",codice_principio = " & ValidateData.SQLString(codice_principio, 0, True) & _
            ",modo_stampa = " & ValidateData.SQLInteger(modo_stampa) & _
            ",dematerializzata = " & ValidateData.SQLString(dematerializzata, 0, True) & _
            ",ripetibile = " & ValidateData.SQLString(ripetibile, 0, True) & _
            ",terapia_abituale = " & ValidateData.SQLString(terapia_abituale, 0, True) & _
            ",regime_ssn = " & ValidateData.SQLString(regime_ssn, 0, True) & _
            ",prescrivibilita = " & ValidateData.SQLString(prescrivibilita, 0, True) & _
            ",tipo_ricetta = " & ValidateData.SQLString(tipo_ricetta, 0, True) & _
            ",particolare = " & ValidateData.SQLString(particolare, 0, True) & _
            ",blocca = " & ValidateData.SQLString(blocca, 0, True) & _
            ",efficacia = " & ValidateData.SQLString(efficacia, 0, True) & _
            ",nota_farmaco = " & ValidateData.SQLString(nota_farmaco, 0, True) & _
            ",categoria_statistica = " & ValidateData.SQLString(categoria_statistica.descrizione_categoria, 0, True) & _
            ",categoria_statistica_codice = " & ValidateData.SQLString(categoria_statistica.codice_categoria, 0, True) & _
            ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & _
            ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & _
            ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
            ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & _
            ",meta_dati = " & ValidateData.SQLString(meta_dati.XML, 0, True) & _
            ",token_postazione = ''" & tmp_sinc & _
            " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' Both branches decode after the SQL is built, so the object returns to decoded form
        ' whether or not the statement runs. In return_script mode decode follows code without any
        ' database call between them.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        Else
            ' The status from ExecCommand is returned as is; the object is not reread, so defaults
            ' set only by the database are not reflected in memory.
            rc = DB.ExecCommand(strSQL)
            If DB.Archivio_Rete <> "" Then decode()
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Deletes the row by rowguid, then may record the deletion in seltaren_cancellazioni.
    ''' tipo_canc defaults to "AUT"; passing "MAN" always records the deletion.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        ' The stamps are set only so that they can be written into the deletion row; the deleted
        ' row itself is not updated.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        strSQL = "DELETE FROM seltaren_ricette_temp  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            ' The deletion row is written only if the record was synchronized after it was
            ' inserted, or the deletion is manual. Example: a new record keeps the far-past
            ' ultima_sincronizzazione from the constructor, so an "AUT" delete writes no deletion
            ' row.
            If ultima_sincronizzazione > inserimento_data Or tipo_canc = "MAN" Then
                strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(Tablename, 0, True) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
                rc = DB.ExecCommand(strSQL)
            Else
                ' A delete that needs no deletion row still reports success.
                rc = "OK"
            End If
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Finds the row under a given codice with a given AIC text; single quotes in aic are doubled
    ''' so the value stays one SQL literal. If several rows match, Read loads only the first.
    ''' </summary>
    Public Function ReadByAic(ByVal _codice As Guid, ByVal aic As String, ByRef DB As SQL) As String
        Dim strSQL As String
        ' The AIC is compared against the stored column as given. In network mode that column
        ' holds coded text, so a plain value matches only if coding leaves it unchanged.
        strSQL = "SELECT * FROM seltaren_ricette_temp WHERE codice_aic = '" & Replace(aic, "'", "''") & "' AND codice = '{" & _codice.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Loads the first row returned for the codice; with several rows sharing a codice, which one
    ''' is loaded depends on the order the database returns them in.
    ''' </summary>
    Public Function ReadByCodice(ByVal _codice As Guid, ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_ricette_temp WHERE codice = '{" & _codice.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_ricette_temp WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Shared by the three Read methods: it runs the query, returns the getView status on failure,
    ''' loads row 0 on success, and returns "NF" when no row matched. On "NF" the object keeps
    ''' whatever values it had before.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim I As myDataView = Nothing
        rc = DB.getView(I, strSQL, Tablename)
        If rc <> "OK" Then
            Return rc
        Else
            If I.Count > 0 Then
                rc = Load_Record(I, DB, 0)
            Else
                rc = "NF"
            End If
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Fills every property from row riga of an existing view, so a caller can load many records
    ''' from one query. Only Count &gt; 0 is checked, so riga must be a valid index. When the view
    ''' is empty it returns "NF" and leaves the object untouched.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            ' rowguid is read with no DBNull check, so the view must contain a non-null rowguid
            ' column.
            rowguid = Dw(riga).Item("rowguid")
            ' A null codice leaves the previous value in place (Guid.Empty for a fresh instance)
            ' instead of failing.
            If Not IsDBNull(Dw(riga).Item("codice")) Then
                codice = Dw(riga).Item("codice")
            End If
            pezzi = Dw.getIntegerValue(riga, "pezzi")
            nome = Dw.getStringValue(riga, "nome", True)
            dosaggio = Dw.getStringValue(riga, "dosaggio", True)
            ssn = Dw.getStringValue(riga, "ssn", True)
            nota_cuf = Dw.getStringValue(riga, "nota_cuf", True)
            nome = Dw.getStringValue(riga, "nome", True)
            dose_fissa = Dw.getIntegerValue(riga, "dose_fissa")
            esenzione = Dw.getStringValue(riga, "esenzione", True)
            esenzione_numero_reddito = Dw.getStringValue(riga, "esenzione_numero_reddito", True)
            esenzione_numero_patologia = Dw.getStringValue(riga, "esenzione_numero_patologia", True)
            esenzione_numero_invalidita = Dw.getStringValue(riga, "esenzione_numero_invalidita", True)
            caselle_a_disposizione_regione = Dw.getStringValue(riga, "caselle_a_disposizione_regione", True)
            campo_tipo_ricetta = Dw.getStringValue(riga, "campo_tipo_ricetta", True)
            esenzione_reddito = Dw.getStringValue(riga, "esenzione_reddito", True)
            esenzione_altre = Dw.getStringValue(riga, "esenzione_altre", True)
            pezzi_per_ricetta = Dw.getIntegerValue(riga, "pezzi_per_ricetta")
            prezzo = Dw.getDoubleValue(riga, "prezzo")
            prezzo_riferimento = Dw.getDoubleValue(riga, "prezzo_riferimento")
            ricettario = Dw.getStringValue(riga, "ricettario", True)
            non_sostituibile = Dw.getStringValue(riga, "non_sostituibile", True)
            nota_non_sostituibile = Dw.getStringValue(riga, "nota_non_sostituibile", True)
            nota_non_sostituibile_codice = Dw.getStringValue(riga, "nota_non_sostituibile_codice", True)
            codice_icd = Dw.getStringValue(riga, "codice_icd", True)
            suggerita = Dw.getStringValue(riga, "suggerita", True)
            da_stampare = Dw.getStringValue(riga, "da_stampare", True)
            codice_aic = Dw.getStringValue(riga, "codice_aic", True)
            codice_reg = Dw.getStringValue(riga, "codice_reg", True)
            codice_atc = Dw.getStringValue(riga, "codice_atc", True)
            nota_reg = Dw.getStringValue(riga, "nota_reg", True)
            codice_principio = Dw.getStringValue(riga, "codice_principio", True)
            ripetibile = Dw.getStringValue(riga, "ripetibile", True)
            terapia_abituale = Dw.getStringValue(riga, "terapia_abituale", True)
            regime_ssn = Dw.getStringValue(riga, "regime_ssn", True)
            particolare = Dw.getStringValue(riga, "particolare", True)
            tipo_ricetta = Dw.getStringValue(riga, "tipo_ricetta", True)
            prescrivibilita = Dw.getStringValue(riga, "prescrivibilita", True)
            blocca = Dw.getStringValue(riga, "blocca", True)
            efficacia = Dw.getStringValue(riga, "efficacia", True)
            modo_stampa = Dw.getIntegerValue(riga, "modo_stampa")
            dematerializzata = Dw.getStringValue(riga, "dematerializzata", True)
            nota_farmaco = Dw.getStringValue(riga, "nota_farmaco", True)
            ' Depends on codice having been loaded above; the category object is filled by a
            ' lookup on its description and codice, not from the stored code column.
            categoria_statistica.ReadByDescrizione(Dw.getStringValue(riga, "categoria_statistica", True), Me.codice, DB)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            Dim tmp_meta_dati As String = Dw.getStringValue(riga, "meta_dati", True)
            ' Only text starting with "<" is treated as metadata XML. Empty or other text, or XML
            ' that fails to parse, replaces meta_dati with a fresh empty instance, so
            ' ApplicazioneTDL then reads NotSet.
            If tmp_meta_dati <> "" AndAlso tmp_meta_dati.StartsWith("<") Then
                Try
                    meta_dati.XML = tmp_meta_dati
                Catch ex As Exception
                    meta_dati = New MetaDatiPrescrizione
                End Try
            Else
                meta_dati = New MetaDatiPrescrizione
            End If

            ' The decode runs after every field is loaded, turning the coded column values back
            ' into plain text in memory.
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
#End Region

    ''' <summary>
    ''' Shallow copy: the clone shares mySec, categoria_statistica and meta_dati with the original,
    ''' so changing the metadata of one changes the other.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' Interface entry point that forwards to InsertNet, keeping the caller's authorship and update
    ''' stamps.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function

    ''' <summary>
    ''' Interface entry point with no return_script argument; it always runs the UPDATE rather than
    ''' returning its text.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function

End Class

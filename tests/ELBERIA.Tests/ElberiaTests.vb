' Jobs of ELBERIA that run without a database server, through the classes the host program uses.
' [Global].GB and obj_Parametri are process-wide, so the test classes share one collection (run in
' series) and the Data_Global the host program would build.
Public Module Ambiente
    ''' <summary>
    ''' Guards the one-time creation of the shared Data_Global when test classes are built at the
    ''' same time.
    ''' </summary>
    Private ReadOnly initLock As New Object

    ''' <summary>
    ''' The first call creates and initialises the shared Data_Global and gives it an empty holder
    ''' and a logged-in user known only by fiscal code; later calls find it set and do nothing. The
    ''' check runs inside the lock, so a second caller waits instead of building another copy.
    ''' </summary>
    Public Sub Prepara()
        SyncLock initLock
            If [Global].GB Is Nothing Then
                Dim gb As New Data_Global
                [Global].GB = gb
                gb.Init()
                gb.obj_Titolare = New Data_Titolare
                gb.UtenteLoggato = New Record_Utenti With {.codice_fiscale = "RSSMRA70A01H501U"}
            End If
        End SyncLock
    End Sub
End Module

<Collection("ELBERIA")>
Public Class ElberiaTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own temporary folder.
    ''' </summary>
    Private ReadOnly cartella As String = Path.Combine(Path.GetTempPath(), "elberia-tests-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Prepara()
        Directory.CreateDirectory(cartella)
    End Sub

    ' ELB-9: the three configuration files written and read back; the connection password is on
    ' disk only encoded.
    <Fact>
    Public Sub ELB9_file_di_configurazione_scritti_e_riletti()
        Dim rc As String = ""
        ' Only the patients' data source and password are set; the rest of the connection keeps
        ' its defaults.
        Dim conn As New Data_Connessione With {.DataSource_Assistiti = "127.0.0.1,14330", .Password_Assistiti = "pw-prova"}
        Dim fileConn As String = Path.Combine(cartella, "prova.connessione.xml")
        Assert.Equal("OK", conn.Save(fileConn))
        ' The password must not appear as plain text anywhere in the saved file.
        Assert.DoesNotContain("pw-prova", File.ReadAllText(fileConn))
        ' Load returns a new object and reports its status through rc.
        Dim conn2 As Data_Connessione = New Data_Connessione().Load(fileConn, rc)
        Assert.Equal("127.0.0.1,14330", conn2.DataSource_Assistiti)
        Assert.Equal("pw-prova", conn2.Password_Assistiti)
        ' the same object saved again: still encoded once on disk
        Assert.Equal("OK", conn.Save(fileConn))
        ' Saving the same object a second time must not encode the already encoded password again,
        ' or this load would no longer give the plain text back.
        Assert.Equal("pw-prova", New Data_Connessione().Load(fileConn, rc).Password_Assistiti)

        Dim par As New Data_Parametri With {.URL_Rete = "127.0.0.1:8089/"}
        Dim filePar As String = Path.Combine(cartella, "Predefiniti.parametri.xml")
        Assert.Equal("OK", par.Save(filePar))
        ' Parameters and holder are loaded through a load call that is told the type to build.
        Assert.Equal("127.0.0.1:8089/", New Data_Parametri().load(filePar, GetType(Data_Parametri), rc).URL_Rete)

        Dim tit As New Data_Titolare With {.Nome_Titolare = "Dott. Prova", .Codice_ASL = "030301"}
        Dim fileTit As String = Path.Combine(cartella, "Predefinito.titolare.xml")
        Assert.Equal("OK", tit.Save(fileTit))
        Dim tit2 As Data_Titolare = New Data_Titolare().Load(fileTit, GetType(Data_Titolare), rc)
        Assert.Equal("Dott. Prova", tit2.Nome_Titolare)
        ' Loading records in the holder the path it came from.
        Assert.Equal(fileTit, tit2.fileTitolare)
        ' the region from a six-character ASL code; the autonomous provinces' codes begin with 04
        Assert.True(tit2.isLombardia)
        ' A code beginning with 04 is an autonomous province; this one must be Bolzano and not
        ' Trento.
        Dim bolzano As New Data_Titolare With {.Codice_ASL = "041101"}
        Assert.True(bolzano.isProvBolzano)
        Assert.False(bolzano.isProvTrento)
    End Sub

    ' ELB-12: field encryption round trip, and password hashes.
    <Fact>
    Public Sub ELB12_cifratura_e_password()
        Dim sec As New Security
        ' Encoding with the flag set must change the text, and decoding with the same flag must
        ' restore it.
        Dim cifrato As String = sec.code("Rossi Mario", True)
        Assert.NotEqual("Rossi Mario", cifrato)
        Assert.Equal("Rossi Mario", sec.decode(cifrato, True))
        ' Text that is not an encoding (not hex, or not a multiple of 16) comes back as it is.
        Assert.Equal("non cifrato", sec.decode("non cifrato", True))

        Dim salt As String = Security.Create_salt()
        ' The salt is generated, then the hash is checked against the right password and against
        ' one that differs only in the last digit.
        Dim hash As String = Security.Passwords.Hash_password("Segreta123", salt)
        Assert.True(Security.Passwords.Verify_password("Segreta123", hash, salt))
        Assert.False(Security.Passwords.Verify_password("Segreta124", hash, salt))
        ' The hash comes from the upper-case form, and the overload that takes the user accepts
        ' the lower-case password, so this kind of password ignores case; a password one character
        ' shorter still fails.
        Dim utente As New Record_Utenti With {.password_salt = salt, .password = Security.Passwords.Hash_case_insensitive_password("SEGRETA123", salt)}
        Assert.True(Security.Passwords.Verify_password("segreta123", utente))
        Assert.False(Security.Passwords.Verify_password("segreta12", utente))
    End Sub

    ' ELB-13: in-memory compression (the form records and the network archive store) and a
    ' password zip file.
    <Fact>
    Public Sub ELB13_zip_in_memoria_e_file_con_password()
        ' Accented characters test the text round trip, and 500 repeated characters make the text
        ' compressible, so the compressed form must be shorter.
        Dim testo As String = "<prescrizione>àèìòù " & New String("x"c, 500) & "</prescrizione>"
        Dim compresso As Byte() = zip.af(testo)
        Assert.True(compresso.Length < testo.Length)
        ' An empty password is passed when unzipping an in-memory buffer.
        Assert.Equal(testo, zip.unzip(compresso, ""))
        ' The SQL form is a quoted literal; the quotes are trimmed before decoding it back.
        Assert.Equal(testo, ValidateData.UnzippedBase64StringValue(ValidateData.SQLZippedBase64string(testo).Trim("'"c)))

        Dim origine As String = Path.Combine(cartella, "referto.txt")
        File.WriteAllText(origine, testo)
        Dim archivio As String = Path.Combine(cartella, "referto.zip")
        Assert.Equal("OK", zip.ZipFile(archivio, origine, "Segreta123"))
        ' The protection check reports "SI" for an archive made with a password.
        Assert.Equal("SI", zip.IsZipFilePretcted(archivio))
        Dim uscita As String = Path.Combine(cartella, "estratti")
        ' A wrong password must not give "OK".
        Assert.NotEqual("OK", zip.unzipFile(archivio, uscita, "sbagliata"))
        Dim nomi As New List(Of String)
        ' Extraction with the right password fills nomi with the names of the extracted entries:
        ' here, only the source file.
        Assert.Equal("OK", zip.unzipFiles(archivio, uscita, "Segreta123", nomi))
        Assert.Equal({"referto.txt"}, nomi.ToArray)
        Assert.Equal(testo, File.ReadAllText(Path.Combine(uscita, "referto.txt")))
        ' a missing source file makes no archive
        Assert.NotEqual("OK", zip.ZipFile(Path.Combine(cartella, "vuoto.zip"), Path.Combine(cartella, "manca.txt")))
    End Sub

    ' ELB-7: in-memory code tables.
    <Fact>
    Public Sub ELB7_tabelle_di_codici_in_memoria()
        ' With urgent and scheduled allowed, the table holds a blank first row, then one row per
        ' allowed flag: "", "U", "P".
        Dim prio As New Tab_Priorita([Global].DFDenums.enListaPrioritaUtilizzabile.Urgente Or [Global].DFDenums.enListaPrioritaUtilizzabile.Programmata)
        Assert.Equal({"", "U", "P"}, prio.myDataTable.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("priorita"))).ToArray)
        Dim terapie As New Tab_Terapie
        Assert.Equal("Terapia Diabetologica", terapie.tipo("INSULINA"))
        ' An unknown therapy gives an empty string, not an error.
        Assert.Equal("", terapie.tipo("sconosciuta"))
    End Sub

    ' SQL literals: quotes, NULL, trimming, dates, guids, numbers and flags.
    <Fact>
    Public Sub ValidateData_testo_e_null()
        ' Single quotes are doubled and spaces are kept by default; passing True as the third
        ' argument trims.
        Assert.Equal("'O''Neil'", ValidateData.SQLString("O'Neil"))
        Assert.Equal("'  a  '", ValidateData.SQLString("  a  "))
        Assert.Equal("'a'", ValidateData.SQLString("  a  ", 0, True))
        ' Nothing, and DBNull when not nullable, both become an empty literal.
        Assert.Equal("''", ValidateData.SQLString(Nothing))
        Assert.Equal("''", ValidateData.SQLString(DBNull.Value, ValidateData.enNullable.No, ValidateData.enTruncable.Yes))
        ' Blank text that may be null becomes NULL once trimmed.
        Assert.Equal("NULL", ValidateData.SQLString("   ", ValidateData.enNullable.Yes, True))
    End Sub

    <Fact>
    Public Sub ValidateData_date_guid_numeri_flag()
        ' Date-times carry milliseconds in ISO form; SQLDate keeps only yyyyMMdd and drops the
        ' time.
        Assert.Equal("'2021-03-05T14:30:07.250'", ValidateData.SQLDateTime(New Date(2021, 3, 5, 14, 30, 7, 250)))
        Assert.Equal("'20210305'", ValidateData.SQLDate(New Date(2021, 3, 5, 14, 30, 7)))
        ' 1 Jan 1800 is what myDataView gives for a NULL date: it goes back as NULL.
        Assert.Equal("NULL", ValidateData.SQLDateTime(#1/1/1800#))
        ' Date.MinValue also goes out as NULL.
        Assert.Equal("NULL", ValidateData.SQLDate(Date.MinValue))
        Dim g As New Guid("0a1b2c3d-4e5f-6071-8293-a4b5c6d7e8f9")
        ' Guids go out upper case and in braces; Guid.Empty becomes NULL.
        Assert.Equal("'{0A1B2C3D-4E5F-6071-8293-A4B5C6D7E8F9}'", ValidateData.SQLGuid(g))
        Assert.Equal("NULL", ValidateData.SQLGuid(Guid.Empty))
        Assert.Equal("-12", ValidateData.SQLInteger(-12))
        ' the literals a view gives for a row keep the sign
        Dim numeri As New DataTable
        numeri.Columns.Add("intero", GetType(Integer))
        numeri.Columns.Add("decimale", GetType(Double))
        numeri.Rows.Add(-12, -3.5)
        ' A myDataView built over a plain DataTable must give signed literals for both columns.
        Dim vista As New myDataView(numeri)
        Assert.Equal("-12", vista.getSQLInteger(0, "intero"))
        Assert.Equal("-3.5", vista.getSQLDouble(0, "decimale"))
        Dim culturaPrima = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' Italian culture uses a comma for decimals, yet SQLDouble must still write a dot; the
            ' culture is restored in Finally so later tests are not affected.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
            Assert.Equal("3.5", ValidateData.SQLDouble(3.5))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culturaPrima
        End Try
        ' SQL flags are 1/0, text flags S/N; StringToBool trims and ignores case, so " s " is
        ' True.
        Assert.Equal("1", ValidateData.SqlBool(True))
        Assert.Equal("0", ValidateData.SqlBool(False))
        Assert.Equal("S", ValidateData.BoolToString(True))
        Assert.Equal("N", ValidateData.BoolToString(False))
        Assert.True(ValidateData.StringToBool(" s "))
        Assert.False(ValidateData.StringToBool("N"))
    End Sub

    ' Service metadata: each property reads its own key, stored by name in the XML.
    <Fact>
    Public Sub MetadatiPrestazione_chiavi()
        Dim meta As New MetadatiPrestazione
        ' Raw values are keyed by metadata id; the XML stores each value under the key's name, as
        ' the Contains check shows.
        meta.RawData.Add([Global].DFDenums.enMetadataID.nApplicazSesso, "2")
        meta.RawData.Add([Global].DFDenums.enMetadataID.NumeroMaxPrestazioni, "4")
        meta.RawData.Add([Global].DFDenums.enMetadataID.ListaPriorita, "B|D")
        meta.RawData.Add([Global].DFDenums.enMetadataID.sTipoAccesso, "P")
        Dim xml As String = meta.XML
        Assert.Contains("NumeroMaxPrestazioni", xml)
        Dim letto As New MetadatiPrestazione With {.XML = xml}
        ' From the values added above: "2" reads as Femmine, "B|D" as Breve Or Differita, "P" as
        ' Prima_visita.
        Assert.Equal([Global].DFDenums.enApplicabilitaSesso.Femmine, letto.ApplicabileSesso)
        Assert.Equal(4, letto.NumeroMaxPrestazioni)
        Assert.Equal([Global].DFDenums.enListaPrioritaUtilizzabile.Breve Or [Global].DFDenums.enListaPrioritaUtilizzabile.Differita, letto.PrioritaUtilizzabili)
        Assert.Equal([Global].DFDenums.enTipoAccesso.Prima_visita, letto.TipoAccesso)
        ' With no value stored, the maximum number of services reads as Integer.MaxValue.
        Assert.Equal(Integer.MaxValue, New MetadatiPrestazione().NumeroMaxPrestazioni)
    End Sub

    ' ELB-5 without a server: an exemption row loaded, written back as SQL, and the definition applied.
    <Fact>
    Public Sub Esenzione_riga_caricata_e_definizione_applicata()
        ' The table is built by hand with the columns and types Load_Record reads, so the test
        ' needs no server.
        Dim dt As New DataTable
        For Each c In {"rowguid", "codice"}
            dt.Columns.Add(c, GetType(Guid))
        Next
        For Each c In {"esenzione", "numero", "codice_ssn", "alias", "totale", "status", "valida", "codice_banca_dati", "inizio_validita"}
            dt.Columns.Add(c, GetType(String))
        Next
        dt.Columns.Add("scadenza", GetType(Date))
        Dim riga As Guid = Guid.NewGuid, paziente As Guid = Guid.NewGuid
        ' "T" in totale, "S" in status and valida, and a NULL inizio_validita.
        dt.Rows.Add(riga, paziente, "Ipertensione", "12345", "031", "|||||||", "T", "S", "S", "0A31", DBNull.Value, New Date(2030, 1, 31))
        ' This SQL object only serves loading and script building; no connection is opened.
        Dim db As New SQL([Global].GB)
        Dim es As New Record_Esenzione
        ' The last argument is the row index within the view.
        Assert.Equal("OK", es.Load_Record(New myDataView(dt), db, 0))
        Assert.Equal(riga, es.rowguid)
        Assert.Equal(paziente, es.codice)
        Assert.Equal("031", es.codice_ssn)
        Assert.Equal(Record_Esenzione_Base.EnumTipoEsenzioneTotale.Tutti, es.totale)
        Assert.True(es.status)
        Assert.True(es.valida)
        ' a flag list stored with seven entries takes the eighth kind's flag
        es.m_Biffatura_R_DB = "||||||"
        es.Biffatura_R(Record_Esenzione_Base.EnumTipoAssociazioneEsenzione.Libera) = True
        Assert.True(es.Biffatura_R(Record_Esenzione_Base.EnumTipoAssociazioneEsenzione.Libera))
        ' The update script carries the rowguid as an upper-case braced literal and the expiry
        ' date in the SQLDateTime form, at midnight.
        Dim script As String = es.UpdateNet(db, "", True)
        Assert.Contains("'{" & riga.ToString.ToUpper & "}'", script)
        Assert.Contains("'2030-01-31T00:00:00.000'", script)

        Dim definizione As New Record_tab_esenzioni With {.nome = "Ipertensione arteriosa", .ssn = "031", .valida = "S"}
        ' The first call copies the definition's name into esenzione and returns True; an
        ' identical second call returns False.
        Assert.True(es.impostaParametriDaDefinizione(definizione, "N"))
        Assert.Equal("Ipertensione arteriosa", es.esenzione)
        Assert.False(es.impostaParametriDaDefinizione(definizione, "N"))
    End Sub

End Class

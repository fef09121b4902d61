' Example: creates the real Data_Global of ELBERIA and runs the jobs that need no database server
' (ELB-9, ELB-12, ELB-13, ELB-7, the SQL literals and the service metadata) on the input given on
' the command line:  ElberiaExample.exe <folder> <text> <password> <therapy class> <priorities, e.g. U|B>
' With three more arguments, <parameters file> <certificate .cer> <archive name>, it also runs ELB-11:
' a read from the network archive named in the parameters (the NetworkArchive stand-in), over the
' project's SOAP proxy.
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 5 Then
            Console.WriteLine("uso: ElberiaExample <cartella> <testo> <password> <classe terapia> <priorita, es. U|B>")
            Return 2
        End If
        Dim cartella As String = Path.GetFullPath(args(0))
        Dim testo As String = args(1)
        Dim password As String = args(2)
        Dim classe As String = args(3)
        Dim priorita As String = args(4)
        Directory.CreateDirectory(cartella)

        ' Data_Global as the host program builds it: Init derives the folders and creates the
        ' parameters; the holder comes after, because Security reads both.
        [Global].GB = New Data_Global
        Console.WriteLine("Data_Global.Init: " & [Global].GB.Init())
        [Global].GB.obj_Titolare = New Data_Titolare

        ' ELB-9: connection, parameters and holder files written and read back.
        Dim rc As String = ""
        Dim conn As New Data_Connessione
        conn.DataSource_Assistiti = testo
        Dim fileConn As String = Path.Combine(cartella, "Predefinita.connessione.xml")
        Console.WriteLine("ELB-9 connessione salvata: " & conn.Save(fileConn))
        Dim conn2 As Data_Connessione = New Data_Connessione().Load(fileConn, rc)
        Console.WriteLine("ELB-9 connessione riletta: DataSource_Assistiti=" & conn2.DataSource_Assistiti & " catalogo=" & conn2.InitialCatalog_Assistiti)
        Dim par As Data_Parametri = [Global].obj_Parametri
        par.URL_Rete = testo
        Dim filePar As String = Path.Combine(cartella, "Predefiniti.parametri.xml")
        Console.WriteLine("ELB-9 parametri salvati: " & par.Save(filePar))
        Dim par2 As Data_Parametri = New Data_Parametri().load(filePar, GetType(Data_Parametri), rc)
        Console.WriteLine("ELB-9 parametri riletti: URL_Rete=" & par2.URL_Rete)
        Dim tit As Data_Titolare = [Global].GB.obj_Titolare
        tit.Nome_Titolare = testo
        Dim fileTit As String = Path.Combine(cartella, "Predefinito.titolare.xml")
        Console.WriteLine("ELB-9 titolare salvato: " & tit.Save(fileTit))
        Dim tit2 As Data_Titolare = New Data_Titolare().Load(fileTit, GetType(Data_Titolare), rc)
        Console.WriteLine("ELB-9 titolare riletto: Nome_Titolare=" & tit2.Nome_Titolare)

        ' ELB-12: field encryption and password hashes.
        Dim sec As New Security
        Dim cifrato As String = sec.code(testo, True)
        Console.WriteLine("ELB-12 code: " & cifrato & " decode: " & sec.decode(cifrato, True))
        Dim salt As String = Security.Create_salt()
        Dim hash As String = Security.Passwords.Hash_password(password, salt)
        Console.WriteLine("ELB-12 password giusta accettata: " & Security.Passwords.Verify_password(password, hash, salt) &
                          ", sbagliata accettata: " & Security.Passwords.Verify_password(password & "x", hash, salt))

        ' ELB-13: in-memory zip and a password zip file.
        Dim compresso As Byte() = zip.af(testo)
        Console.WriteLine("ELB-13 af: " & compresso.Length & " byte, unzip: " & zip.unzip(compresso, ""))
        Dim fileTesto As String = Path.Combine(cartella, "testo.txt")
        File.WriteAllText(fileTesto, testo)
        Dim fileZip As String = Path.Combine(cartella, "testo.zip")
        Console.WriteLine("ELB-13 ZipFile con password: " & zip.ZipFile(fileZip, fileTesto, password) & ", protetto: " & zip.IsZipFilePretcted(fileZip))
        Dim uscita As String = Path.Combine(cartella, "estratti")
        Console.WriteLine("ELB-13 unzipFile password sbagliata: " & zip.unzipFile(fileZip, uscita, password & "x"))
        Console.WriteLine("ELB-13 unzipFile: " & zip.unzipFile(fileZip, uscita, password) & " -> " & File.ReadAllText(Path.Combine(uscita, "testo.txt")))

        ' Service metadata (priorities stored by key name) and ELB-7's in-memory code tables.
        Dim meta As New MetadatiPrestazione
        meta.RawData.Add([Global].DFDenums.enMetadataID.ListaPriorita, priorita)
        Dim meta2 As New MetadatiPrestazione With {.XML = meta.XML}
        Console.WriteLine("MetadatiPrestazione: XML di " & meta.XML.Length & " caratteri, PrioritaUtilizzabili=" & meta2.PrioritaUtilizzabili.ToString)
        Dim prio As New Tab_Priorita(meta2.PrioritaUtilizzabili)
        Console.WriteLine("ELB-7 Tab_Priorita: " & String.Join(",", prio.myDataTable.Rows.Cast(Of DataRow).Select(Function(r) "'" & r("priorita") & "'=" & r("descrizione"))))
        Console.WriteLine("ELB-7 Tab_Terapie.tipo(" & classe & "): '" & New Tab_Terapie().tipo(classe) & "'")

        ' SQL literals of the input.
        Console.WriteLine("SQLString: " & ValidateData.SQLString(testo) & "  SQLString(Yes) di '': " & ValidateData.SQLString("", ValidateData.enNullable.Yes) &
                          "  SQLDateTime(Now): " & ValidateData.SQLDateTime(Now) & "  SQLGuid(Empty): " & ValidateData.SQLGuid(Guid.Empty))
        If args.Length >= 8 Then Elb11(args(5), args(6), args(7))
        Return 0
    End Function

    ' ELB-11: the parameters file names the network archive; a record read goes to it, and the
    ' archive sign-in (GetTocken) answers first.
    Sub Elb11(fileParametri As String, fileCertificato As String, archivio As String)
        Dim rc As String = ""
        [Global].obj_Parametri = New Data_Parametri().load(fileParametri, GetType(Data_Parametri), rc)
        Console.WriteLine("ELB-11 parametri: URL_Rete=" & [Global].obj_Parametri.URL_Rete & " RETE_Usa_Socket=" & [Global].obj_Parametri.RETE_Usa_Socket)
        ' The stand-in's self-signed certificate is trusted by the host, pinned to the file it wrote.
        Dim atteso As New System.Security.Cryptography.X509Certificates.X509Certificate2(fileCertificato)
        System.Net.ServicePointManager.ServerCertificateValidationCallback =
            Function(s, cert, chain, errori) cert IsNot Nothing AndAlso cert.GetCertHashString() = atteso.Thumbprint
        Dim db As New SQL([Global].GB)
        db.Archivio_Rete = archivio
        Dim impostazione As New Record_Settings
        Console.WriteLine("ELB-11 lettura dall'archivio di rete '" & archivio & "': " & impostazione.ReadByTipo("prova", db))
    End Sub

End Module

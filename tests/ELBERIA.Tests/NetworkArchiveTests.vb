' ELB-11 over SOAP: with a network archive named, reads and writes go through the proxy fpfnet1 to
' the archive, whose sign-in (GetTocken) comes first. The stand-in always refuses it.
<Collection("ELBERIA")>
Public Class NetworkArchiveTests

    Public Sub New()
        Prepara()
    End Sub

    <Fact>
    Public Sub ELB11_archivio_di_rete_rifiuta_l_accesso()
        Dim certificati As String = Path.Combine(Path.GetTempPath(), "elberia-na-" & Guid.NewGuid.ToString("N"))
        Dim parametriPrima As Data_Parametri = [Global].obj_Parametri
        Dim callbackPrima = System.Net.ServicePointManager.ServerCertificateValidationCallback
        Using server As New NetworkArchive.NetworkArchiveServer(0, certificati)
            Try
                [Global].obj_Parametri = New Data_Parametri With {.URL_Rete = server.UrlRete, .RETE_Usa_Socket = "N"}
                Dim impronta As String = server.Certificate.Thumbprint
                System.Net.ServicePointManager.ServerCertificateValidationCallback =
                    Function(s, cert, chain, errori) cert IsNot Nothing AndAlso cert.GetCertHashString() = impronta
                Dim db As New SQL([Global].GB)
                db.Archivio_Rete = "studio1"
                Dim impostazione As New Record_Settings
                Assert.Equal(NetworkArchive.NetworkArchiveServer.Refusal, impostazione.ReadByTipo("prova", db))
                Assert.Equal(NetworkArchive.NetworkArchiveServer.Refusal, db.ExecCommand("DELETE FROM seltaren_settings"))
                Assert.Equal(2, server.Requests)
            Finally
                [Global].obj_Parametri = parametriPrima
                System.Net.ServicePointManager.ServerCertificateValidationCallback = callbackPrima
            End Try
        End Using
    End Sub

    ' ELB-11: the update script for the network archive carries the encoded fields, and the record
    ' in memory keeps its plain values and its type, also when it was never loaded.
    <Fact>
    Public Sub ELB11_script_per_l_archivio_di_rete_e_record_in_chiaro()
        Dim db As New SQL([Global].GB)
        db.Archivio_Rete = "studio1"
        Dim esame As New Record_Esami_Dettaglio With {.codice = Guid.NewGuid, .tipo = "LA", .nome = "EMOCROMO"}
        Dim script As String = esame.UpdateNet(db, True)
        Assert.Contains("tipo = 'LA'", script)
        Assert.DoesNotContain("EMOCROMO", script)
        Assert.Equal("EMOCROMO", esame.nome)
        Assert.Equal("LA", esame.tipo)
        Assert.Contains("nome = '" & New Security().code("EMOCROMO") & "'", esame.UpdateNet(db, True))
    End Sub

    ' ELB-11 over the socket: each message is text; a peer that sends any other object gets KO.
    <Fact>
    Public Sub ELB11_dal_socket_si_legge_solo_testo()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Using client As New Net.Sockets.TcpClient
            client.Connect(Net.IPAddress.Loopback, CType(listener.LocalEndpoint, Net.IPEndPoint).Port)
            Using peer = listener.AcceptTcpClient()
                StreamHelper.WriteObject("<NetObject />", peer.GetStream())
                StreamHelper.WriteObject(New Collections.ArrayList From {"K2"}, peer.GetStream())
                Dim rc As String = ""
                Assert.Equal("<NetObject />", StreamHelper.ReadObject(client.GetStream(), rc))
                Assert.Equal("OK", rc)
                Assert.Null(StreamHelper.ReadObject(client.GetStream(), rc))
                Assert.StartsWith("KO", rc)
            End Using
        End Using
        listener.Stop()
    End Sub

End Class

' Client side of a request/response link to a TCP server that speaks serialized NetObject messages
' and answers every call with a status string, "OK" or "KO" plus a reason. The expected order is
' ConnectTo, which waits for the server's CONNECT greeting, then GenerateKey, which exchanges key
' data and creates the shared EncryptedCommunicator, then any number of SendEncrypted calls. Each
' request encrypts only the msg field, sends the object, then blocks until one reply arrives and
' decrypts it. The request, the reply and the status pass through the Thread_ fields.
Imports System.Threading
Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Public Class SyncConnection

    Private numDebug As Long = 0
    ''' <summary>
    ''' Both timers run once, 1 ms after being enabled, because AutoReset is False; Synchronize
    ''' decides which object their events are marshalled to.
    ''' </summary>
    Private WithEvents ReceivedTimer As Timers.Timer
    Private WithEvents ClosedTimer As Timers.Timer
    ''' <summary>
    ''' Stays Nothing until GenerateKey or CheckKey creates it, so calls that reach encryption
    ''' before that end up as a KO string from the surrounding Catch.
    ''' </summary>
    Private _EncryptedComunicator As EncryptedCommunicator

    Private _Sync As Boolean '' Specifica che la connessione avviene in modalità sincrona
    Private _Client As TcpClient                '' il client
    Private _ClientStream As NetworkStream      '' lo stream del client
    Private _ClientBuffer() As Byte             '' Il buffer da ricezione
    Private ClientPrivateKey As String = "CLIENT_PRIVATE_KEY_PLACEHOLDER"
    Private ServerPublicKey As String = "<RSAKeyValue><Modulus>sCZnaZz4Li585Sw6O4WUFwrDb+cll9aVmYd3WYq9XYIEEAJlkhpzidwL79UQKhuKMZxs017+tpZau9RtyVyC1ehBPxTn5UovYXvidvTeU6XxDc0CRMMiocGKcYM0+C1XWuLt05A0AL6KqYg8Nlha5wZIQYN7tk9xyaL4T8T72+U=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    ''' <summary>
    ''' Request, reply and status handed between SendEncrypted and Thread_SendEncrypted, since a
    ''' thread entry point takes no arguments and returns nothing.
    ''' </summary>
    Dim Thread_Obj1 As NetObject
    Dim Thread_Obj2 As NetObject
    Dim Thread_Rc As String = ""
    ''' <summary>
    ''' Concatenated directly with the file name, so it must end with a path separator.
    ''' </summary>
    Public Debug_Path As String = ""

    Public Sub New()

        ''
        '' Inizializza i timer
        ReceivedTimer = New Timers.Timer
        ReceivedTimer.AutoReset = False
        ReceivedTimer.Interval = 1

        ClosedTimer = New Timers.Timer
        ClosedTimer.AutoReset = False
        ClosedTimer.Interval = 1
    End Sub

    ''''
    '''' PROCEDURE PER LA CONVERSIONE DA ASYNC A SYNC
    ''''
    '''' imposta il synchronizing object
    Public Sub Synchronize(ByVal synchronizingObject As Object)
        ' Passing Nothing clears marshalling on both timers and turns the synchronous flag off.
        ReceivedTimer.SynchronizingObject = synchronizingObject
        ClosedTimer.SynchronizingObject = synchronizingObject
        If synchronizingObject Is Nothing Then
            _Sync = False
        Else
            _Sync = True
        End If
    End Sub

#Region "Client Procedures"


    '''
    ''' Si collega al server remoto
    ''' e ritorna lo stream
    ''''
    Public Function ConnectTo(ByVal hostName As String, _
                              ByVal port As Integer) As String

        ' The constructor both resolves the host and connects, so DNS and connection failures come
        ' back as "KO " plus the exception message.
        Try
            '' Crea il client e connettiti
            _Client = New TcpClient(hostName, port)
            _ClientStream = _Client.GetStream()
            ' The receive buffer is sized to the socket's ReceiveBufferSize.
            ReDim _ClientBuffer(_Client.ReceiveBufferSize - 1)

            '' Ricevi il risultato

            Dim objack As NetObject = Nothing
            ' The server must speak first: the first object read has to be of type CONNECT, or the
            ' connection counts as failed even though the socket stays open.
            Dim rc As String = Receive(objack)
            If rc = "OK" Then

                '' Verifica il risultato
                If objack.type = "CONNECT" Then
                    Return "OK"
                Else
                    Return "KO Risposta errata ricevuta dal server."
                End If

            Else
                Return rc
            End If

        Catch ex As Exception
            Return "KO " & ex.Message
        End Try

    End Function

    Public Function Disconnect() As String

        Try
            ' Clearing _Client makes a second call skip the close and just return "OK"; the stream
            ' is closed before the client that owns it.
            If Not _Client Is Nothing Then
                _ClientStream.Close()
                _Client.Close()
                _Client = Nothing
            End If
            Return "OK"

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

#End Region

    ''
    ''
    '' Invia i dati in modo criptato
    ''
    ''

    Public Sub Thread_SendEncrypted()
        Try

            ''
            '' Debug
            ''
            If Debug_Path <> "" Then
                numDebug = numDebug + 1
                ' Right keeps the last five digits of the counter, so request 7 writes
                ' debug_00007_1.xml, and after 99999 the names wrap, e.g. 123456 gives 23456.
                Dim filename As String = Debug_Path & "debug_" & Right("00000" & numDebug.ToString.Trim, 5) & "_1.xml"
                IO.File.WriteAllText(filename, Thread_Obj1.SaveToMemoryString)
            End If


            ''
            ''Cripta il messaggio
            ''
            Dim m As String = Thread_Obj1.msg

            ' Only msg is encrypted; the other fields go out readable. An empty msg is sent as is,
            ' and the ciphertext is Base64 encoded so it fits in the text form of the object.
            If m <> "" Then
                Dim pn() As Byte = _EncryptedComunicator.EncryptData(m)
                Thread_Obj1.msg = Convert.ToBase64String(pn)
            End If

            '' Invia il messagio 
            Thread_Rc = Send(Thread_Obj1.SaveToMemoryString)
            ' A failed send leaves the KO text in Thread_Rc and skips waiting for a reply.
            If Thread_Rc <> "OK" Then Exit Try

            '' riceverer il messaggio
            Thread_Rc = Receive(Thread_Obj2)
            If Thread_Rc = "OK" Then

                ' Only type "M" counts as a valid reply; anything else overwrites the OK status
                ' with an error.
                If Thread_Obj2.type = "M" Then

                    '' Decritta il messaggio
                    Thread_Rc = DecrypMessage(Thread_Obj2)

                    '' Debug
                    If Debug_Path <> "" Then
                        ' Reuses the request's counter, so the _2 file pairs with the _1 file of
                        ' the same request.
                        Dim filename As String = Debug_Path & "debug_" & Right("00000" & numDebug.ToString.Trim, 5) & "_2.xml"
                        IO.File.WriteAllText(filename, Thread_Obj2.SaveToMemoryString)
                    End If

                Else
                    Thread_Rc = "KO Risposta errata ricevuta dal server."
                End If

            End If

        Catch ex As Exception
            Thread_Rc = "KO " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' The worker thread is joined at once, so the caller blocks as with a direct call. The results
    ''' are read back from the shared fields after Join, which overwrites obj2 with the received
    ''' object, or with Nothing if the receive failed.
    ''' </summary>
    Public Function SendEncrypted(ByVal obj1 As NetObject, ByRef obj2 As NetObject) As String

        Dim myThread As New Thread(AddressOf Thread_SendEncrypted)
        Thread_Obj1 = obj1
        Thread_Obj2 = obj2

        '' 2 - Inizia il thread
        myThread.Start()
        myThread.Join()

        '' Restitusce i valori
        obj2 = Thread_Obj2
        Return Thread_Rc

    End Function

    ''' <summary>
    ''' Same flow run on the calling thread.
    ''' </summary>
    Public Function SendEncrypted_nothread(ByVal obj1 As NetObject, ByRef obj2 As NetObject) As String

        Thread_Obj1 = obj1
        Thread_Obj2 = obj2

        Thread_SendEncrypted()

        '' Restitusce i valori
        obj2 = Thread_Obj2
        Return Thread_Rc

    End Function

    '' Decripta le informazioni
    Public Function DecrypMessage(ByRef obj As NetObject) As String

        Try

            ' par2 "0" means the payload is encrypted but not compressed. Any other value,
            ' including a missing one, takes the decrypt-then-unzip path.
            If obj.par2 <> "0" Then
                '' Decritta con compressione
                Dim crc() As Byte = Convert.FromBase64String(obj.msg)

                '' Decripta
                Dim enc() As Byte = _EncryptedComunicator.DecryptAsByteArray(crc)

                '' Decomprime
                obj.msg = zip.unzip(enc, "")
                Return "OK"
            Else
                Dim rc() As Byte = Convert.FromBase64String(obj.msg)
                ' Decritta senza compressione
                obj.msg = _EncryptedComunicator.DecryptAsString(rc)
                Return "OK"
            End If

        Catch ex As Exception
            Return "KO " & ex.Message
        End Try

    End Function

#Region "Comunication"

    '' INVIA O RICEVE QUESTO MESSAGGIO
    Private Function Send(ByVal state As Object) As String
        Try
            Dim ms As New System.IO.MemoryStream

            ' The object is serialized into memory first, so the socket sees a single write.
            StreamHelper.WriteObject(state, ms)
            ' The lock keeps writes from different threads on the shared stream from interleaving.
            SyncLock _ClientStream
                ms.WriteTo(_ClientStream)
            End SyncLock

            Return "OK"
        Catch ex As Exception
            Return "KO " & ex.Message
        End Try
    End Function

    '' Invia un messaggio
    Private Function SendString(ByVal state As String) As String
        Try
            Dim ms As New System.IO.MemoryStream
            ' Raw ASCII bytes with no framing from StreamHelper, unlike Send, and characters
            ' outside ASCII do not survive the encoding.
            Dim buffer() As Byte = System.Text.Encoding.ASCII.GetBytes(state)

            ms.Write(buffer, 0, buffer.Length)
            SyncLock _ClientStream
                ms.WriteTo(_ClientStream)
            End SyncLock

            Return "OK"
        Catch ex As Exception
            Return "KO " & ex.Message
        End Try
    End Function

#End Region

#Region "Comunication"

    Private Function Receive(ByRef obj As Object) As String
        Dim grc As String = ""
        Try

            '' Verifica se posso ricevere qualcosa
            If _ClientStream.CanRead Then

                '' Leggi i dati
                Dim rc As Object = StreamHelper.ReadObject(_ClientStream, grc)

                '' Verifica il risultato
                If grc <> "OK" Then
                    obj = Nothing
                    Return grc
                End If

                '' Elabora il messaggio
                obj = (New NetObject).LoadFromMemoryString(CType(rc, String))
                Return grc

            End If

            ' Reached only when the stream cannot be read; obj is left untouched here.
            Return "KO TcpClient Non può leggere."

        Catch ex As Exception
            Return "KO " & ex.Message
        End Try

    End Function

#End Region

    Public Function GenerateKey() As String

        ''
        '' Genera client privatekey ServerPublicKey
        If IsNothing(_EncryptedComunicator) Then
            ' The communicator is built once and reused across calls.
            _EncryptedComunicator = New EncryptedCommunicator(ClientPrivateKey, ServerPublicKey)
        End If

        Dim k As Byte() = _EncryptedComunicator.GenerateInitialKeyExchangeData()
        Dim s As String = System.Convert.ToBase64String(k)

        '' Invia la richiesta di chiave
        Dim o As NetObject = New NetObject("", "K1", "", s, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim rc As String = Send(o.SaveToMemoryString)
        ' Only the prefix is tested, so any KO status from Send aborts before waiting for a reply.
        If Mid(rc, 1, 2) = "KO" Then
            Return rc
        End If

        Dim KeyExchangeResponse As NetObject = Nothing
        rc = Receive(KeyExchangeResponse)
        If rc = "OK" Then

            '' Verifica il risultato
            If KeyExchangeResponse.type = "K2" Then
                ' The server's "K2" answer completes the exchange through CheckKey, whose status
                ' becomes the result.
                Return CheckKey(KeyExchangeResponse.msg)
            Else
                Return "KO Risposta errata ricevuta dal server."
            End If

        Else
            Return rc
        End If

    End Function

    ''' <summary>
    ''' Can also be called on its own with a Base64 reply. It creates the communicator if needed,
    ''' and an exception raised while checking the response comes back as "KO ".
    ''' </summary>
    Public Function CheckKey(ByVal keySTring As String) As String

        ''
        '' Genera client privatekey ServerPublicKey
        If IsNothing(_EncryptedComunicator) Then
            _EncryptedComunicator = New EncryptedCommunicator(ClientPrivateKey, ServerPublicKey)
        End If

        Dim k As Byte() = Convert.FromBase64String(keySTring)
        Try
            _EncryptedComunicator.CheckKeyExchangeResponse(k)
            Return "OK"
        Catch ex As Exception
            Return "KO " & ex.Message
        End Try

    End Function

End Class

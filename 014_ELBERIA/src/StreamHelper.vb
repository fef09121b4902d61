Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net.Sockets
Imports System.Text

Public Module StreamHelper
    '' copia uno stream in un altro
    Public Sub Copy(ByVal source As Stream, ByVal target As Stream)
        Dim buffer As Byte() = New Byte(4095) {}
        Dim bytesRead As Integer = source.Read(buffer, 0, buffer.Length)
        Do While bytesRead > 0
            target.Write(buffer, 0, bytesRead)
            bytesRead = source.Read(buffer, 0, buffer.Length)
        Loop
    End Sub

    '' salva lo stream su file (lo crea)
    Public Sub SaveToFile(ByVal source As Stream, ByVal fileName As String)
        Dim target As FileStream = File.Create(fileName)
        Copy(source, target)
        target.Close()
    End Sub

    '' salva lo stream su file (in append)
    Public Sub AppendToFile(ByVal source As Stream, ByVal fileName As String)
        Dim target As FileStream = File.Open(fileName, FileMode.Append)
        Copy(source, target)
        target.Close()

    End Sub

    ''
    '' converte lo stream in string
    ''
    Public Function ConvertToString(ByVal source As Stream) As String
        '' salva lo stream in array di bytes
        Dim buffer(source.Length - 1) As Byte
        source.Read(buffer, 0, buffer.Length)
        '' converte in stringa
        Return System.Text.Encoding.ASCII.GetString(buffer)
    End Function

    '' ricostruisce una immagine da uno stream
    Public Function ConvertToImage(ByVal source As Stream) As Image
        Dim target As New MemoryStream
        Copy(source, target)
        target.Position = 0
        Dim retval As Image = Image.FromStream(target)
        '' lo stream deve restare aperto per tutta la vita dell'immagine
        Return retval
    End Function

    ''
    '' legge/scrive un long (8 bytes) in/da uno stream
    ''
    Public Sub WriteLong(ByVal data As Long, ByVal target As Stream)
        Dim bytes(7) As Byte
        bytes(0) = (data And 255) / 1
        bytes(1) = (data And 65280) / 256
        bytes(2) = (data And 16711680) / 65536
        bytes(3) = (data And 4278190080) / 16777216
        bytes(4) = (data And 1095216660480) / 4294967296
        bytes(5) = (data And 280375465082880) / 1099511627776
        bytes(6) = (data And 71776119061217280) / 281474976710656
        bytes(7) = (data And -72057594037927936) / 72057594037927936
        target.Write(bytes, 0, 8)
    End Sub
    Public Function ReadLong(ByVal source As Stream) As Long
        Dim bytes(7) As Byte
        Dim letti As Integer = 0
        Do While letti < 8
            Dim n As Integer = source.Read(bytes, letti, 8 - letti)
            If n = 0 Then Throw New EndOfStreamException()
            letti += n
        Loop
        Dim ritorno As Long
        ritorno = ritorno + bytes(0) * 1.0
        ritorno = ritorno + bytes(1) * 256.0
        ritorno = ritorno + bytes(2) * 65536.0
        ritorno = ritorno + bytes(3) * 16777216.0
        ritorno = ritorno + bytes(4) * 4294967296.0
        ritorno = ritorno + bytes(5) * 1099511627776.0
        ritorno = ritorno + bytes(6) * 281474976710656.0
        ritorno = ritorno + bytes(7) * 72057594037927936.0
        Return ritorno
    End Function

    ''
    '' scrittura/lettura di un oggetto in uno stream
    ''
    Public Sub WriteObject(ByVal obj As Object, ByVal target As Stream)
        '' serializza l'oggetto in memoria
        Dim temptarget As New MemoryStream
        Dim formatter As New BinaryFormatter
        formatter.Serialize(temptarget, obj)
        temptarget.Position = 0
        '' scrive la lunghezza del blocco di memoria nel parametro
        Dim lunghezza As Long = temptarget.Length
        WriteLong(lunghezza, target)
        '' scrive il contenuto della memoria nel parametro
        temptarget.WriteTo(target)
        temptarget.Close()
    End Sub

    Public Function ReadObject(ByVal source As NetworkStream, ByRef rc As String) As Object
        Dim retval As Object
        Try
            ''  legge l'oggetto da una COM e lo costruisce
            Dim obj As Object, formatter As New BinaryFormatter, size As Long, totread As Long, toread As Long
            Dim letti As Integer
            '' legge la dimensione del blocco di dati da caricare
            size = StreamHelper.ReadLong(source)
            '' legge i dati
            Dim Myinputbytes(size - 1) As Byte
            toread = size : totread = 0
            Do
                letti = source.Read(Myinputbytes, totread, toread)
                totread = totread + letti
                If totread >= size Then Exit Do
                If letti = 0 Then Throw New EndOfStreamException()
                toread = size - totread
            Loop
            '' ricrea l'oggetto in memoria
            Dim tempsource As New IO.MemoryStream(Myinputbytes)
            formatter.Binder = New SoloTesto
            obj = formatter.Deserialize(tempsource)
            tempsource.Close()
            rc = "OK"
            retval = obj
        Catch ex As Exception
            rc = "KO " & ex.Message
            retval = Nothing
        End Try
        Return retval
    End Function

    '' i messaggi sono sempre testo (NetObject.SaveToMemoryString): ogni altro tipo viene rifiutato
    Private Class SoloTesto
        Inherits System.Runtime.Serialization.SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Throw New System.Runtime.Serialization.SerializationException("Tipo non ammesso: " & typeName)
        End Function
    End Class

End Module

Imports System.Xml.Serialization
Imports System.IO

<Serializable()> _
Public Class NetObject
    Public id As String
    Public type As String
    Public cmd As String
    Public msg As String
    Public par1, par2, par3, par4, par5 As String
    Public Sub New()

    End Sub
    Public Sub New(ByVal id1 As String, ByVal type1 As String, ByVal cmd1 As String, ByVal msg1 As String, ByVal par1a As String, ByVal par2a As String, ByVal par3a As String, ByVal par4a As String, ByVal par5a As String)
        id = id1
        cmd = cmd1
        type = type1
        msg = msg1
        par1 = par1a : par2 = par2a : par3 = par3a : par4 = par4a : par5 = par5a
    End Sub
    ''
    '' trasforma l'oggetto in stream
    ''
    Public Function SaveToMemoryString() As String
        ' Serializes the public fields through XmlSerializer into memory, then turns each byte
        ' into one character, so the string length equals the stream length.
        Dim ix As Integer
        Dim tmp = New MemoryStream
        Dim s = New XmlSerializer(Me.GetType)
        s.Serialize(tmp, Me)
        '' esporta lo stream in stringa
        Dim outstr As String = ""
        Dim filelen As Integer = tmp.Length
        ' VB array bounds are upper indexes: tempbyt holds filelen + 1 bytes and its last byte is
        ' never copied, while tempstr holds exactly filelen characters.
        Dim tempbyt(filelen) As Byte
        Dim tempstr(filelen - 1) As Char
        ' Serialize leaves the stream position at the end, so it must be rewound before reading.
        tmp.Position = 0
        tmp.Read(tempbyt, 0, filelen)
        For ix = 0 To filelen - 1
            tempstr(ix) = Chr(tempbyt(ix))
        Next ix
        ' Assigning the Char array to a String builds the string from its characters.
        outstr = tempstr
        tmp = Nothing
        Return outstr
    End Function
    Public Function LoadFromMemoryString(ByVal strInp As String) As NetObject
        Dim ix As Integer
        Dim filelen As Integer = Len(strInp)
        Dim tempbyt(filelen) As Byte
        For ix = 0 To filelen - 1
            ' Mid is 1-based, hence ix + 1; Asc reverses the Chr mapping used by
            ' SaveToMemoryString, one character per byte.
            tempbyt(ix) = Asc(Mid(strInp, ix + 1, 1))
        Next ix
        '' reinserisce nello stream e lo deserializza
        Dim tmp As MemoryStream = New MemoryStream
        tmp.Write(tempbyt, 0, filelen)
        ' Rewinding is required, because otherwise Deserialize would start reading at the end of
        ' the written data.
        tmp.Position = 0
        Dim s As New XmlSerializer(Me.GetType)
        ' A new object is returned; the instance this is called on is not changed.
        Dim obj = s.Deserialize(tmp)
        tmp = Nothing
        Return CType(obj, NetObject)
    End Function
End Class

''' <summary>
''' The rest of zip: zip is the name class.SQL calls for af on text sent to the network archive.
''' </summary>
Partial Public Class zip

    Public Shared Function zip(strFlat As String, Optional ByVal password As String = "") As Byte()
        Return af(strFlat, password)
    End Function

End Class

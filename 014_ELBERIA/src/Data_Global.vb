''' <summary>
''' Narrows the base clone to this type and makes Init report "OK" once base setup returns.
''' </summary>
Public Class Data_Global : Inherits Data_Global_base

    Public Overloads Function clone() As Data_Global
        Return MyBase.clone()
    End Function

    Public Overloads Function Init() As String
        MyBase.Init()
        Return "OK"
    End Function

    Public Sub status_wait()

    End Sub
    Public Sub status_on()

    End Sub

End Class

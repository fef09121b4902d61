' Compares version strings part by part, treating both '.' and '-' as separators. maggiore holds
' all the logic. The other three functions swap its arguments, negate its result or both. So for
' equal versions, maggiore and minore give false, and maggiore_uguale and minore_uguale give true.
Imports System.Math

Public Module version_check
    Public Class versione
        ' restituisce true se versione 1 è maggiore di versione 2.
        ' A.A.B.B.C.D e' maggiore di A.A.B.B quindi metto robe più grandi a dx 
        Public Shared Function maggiore(versione1 As String, versione2 As String) As Boolean
            maggiore = False
            ' Turning '-' into '.' makes "1.2-3" split into the three parts 1, 2 and 3.
            Dim v1() As String = eTrim(versione1).Replace("-", ".").Split(".")
            Dim v2() As String = eTrim(versione2).Replace("-", ".").Split(".")

            For i As Integer = 0 To v1.Length - 1
                ' When v1 has more parts than v2 and all shared parts are equal, v1 is greater, so
                ' "1.2.3" beats "1.2". If v2 is the longer one, the loop ends and the result stays
                ' False.
                If v2.Length < i + 1 Then
                    maggiore = True
                    Exit For
                Else
                    ' Parts that are both numeric compare by value, so "10" beats "9". Equal parts
                    ' fall through to the next index.
                    If IsNumeric(v1(i)) And IsNumeric(v2(i)) Then
                        If Val(v1(i)) > Val(v2(i)) Then
                            maggiore = True
                            Exit For
                        ElseIf Val(v2(i)) > Val(v1(i)) Then
                            maggiore = False
                            Exit For
                        End If
                    Else
                        ' For a mixed part such as "3b", Val gives 3 and the leftover text is "b".
                        ' The number decides first, then the leftover text by string comparison,
                        ' so "3b" against "3a" gives True.
                        Dim e1 As Integer = CInt(Val(v1(i)))
                        Dim e1L As String = v1(i).Replace(CStr(e1), "")
                        Dim e2 As Integer = CInt(Val(v2(i)))
                        Dim e2L As String = v2(i).Replace(CStr(e2), "")

                        If e1 > e2 Then
                            maggiore = True
                            Exit For
                        ElseIf e1 < e2 Then
                            maggiore = False
                            Exit For
                        ElseIf e1L > e2L Then
                            maggiore = True
                            Exit For
                        ElseIf e1L < e2L Then
                            maggiore = False
                            Exit For
                        End If
                    End If
                End If
            Next

        End Function
        Public Shared Function maggiore_uguale(versione1 As String, versione2 As String) As Boolean
            ' v1 >= v2 is computed as "v2 is not greater than v1".
            maggiore_uguale = Not maggiore(versione2, versione1)
        End Function
        Public Shared Function minore_uguale(versione1 As String, versione2 As String) As Boolean
            minore_uguale = Not maggiore(versione1, versione2)
        End Function

        Public Shared Function minore(versione1 As String, versione2 As String) As Boolean
            minore = maggiore(versione2, versione1)
        End Function
    End Class
End Module

' Supplies the general helpers shared through the Global module: trimming and null-tolerant string
' conversion, a bit test, line-ending normalisation, age calculation, diacritic removal, byte
' decoding, file-name sanitising, and conversion of enTipoAccesso to and from "P"/"S". It also
' defines FakeLogger, the empty ILog implementation that Global's log fields start with. Most
' helpers treat Nothing as an empty string rather than failing. The exceptions are lf2crlf,
' ToStringEncoding and RemoveInvalidFilesystemCharacters, which dereference their argument
' directly.
Imports System.Globalization
Imports System.IO
Imports System.Text

Partial Public Module [Global]

    '===========================================================================
    '==       Funzione per il ritorno un valore trimmato o null     
    '=====================================================================
    Public Function vbCrLfN(n As Integer) As String
        ' Produces only carriage-return characters, without line feeds. n = 3 gives three CR
        ' characters, n = 0 gives "", and a negative n makes the String constructor throw
        ' ArgumentOutOfRangeException.
        Return New String(Chr(13), n)
    End Function
    ''' <summary>
    ''' Nothing becomes "", because Trim of a null string returns "". Other values are converted
    ''' with ToString and trimmed. A positive lenght keeps at most that many leading characters: "
    ''' abcdef " with 3 gives "abc", and a lenght longer than the text returns it whole.
    ''' </summary>
    Public Function eTrim(value As Object, Optional ByVal lenght As Integer = 0) As String
        Dim strReturn As String = ""

        If value Is Nothing Then
            strReturn = Trim(CStr(value))
        Else
            strReturn = value.ToString.Trim()
        End If

        If lenght > 0 Then
            Return Mid(strReturn, 1, lenght)
        Else
            Return strReturn
        End If
    End Function

    ''' <summary>
    ''' Nothing concatenated with "" gives "". Any other value is returned through ToString without
    ''' trimming, unlike eTrim.
    ''' </summary>
    Public Function eCStr(value As Object) As String

        If value Is Nothing Then
            Return value & ""
        Else
            Return value.ToString
        End If

    End Function

    ''' <summary>
    ''' Any nonzero bitwise And counts as True. bitComp(5, 4) is 4 And so True, and bitComp(5, 2) is
    ''' 0 And so False.
    ''' </summary>
    Public Function bitComp(value1 As Integer, value2 As Integer) As Boolean
        If (value1 And value2) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function lf2crlf(msg As String) As String
        ' The first Replace turns every LF into CRLF, which also turns an existing CRLF into CR CR
        ' LF. The second Replace collapses that back. For example, "a" CR LF "b" LF "c" becomes CR
        ' CR LF then CR LF after "a", and CR LF after "b".
        Return msg.Replace(vbLf, vbCrLf).Replace(vbCr & vbCr & vbLf, vbCrLf)
    End Function

    ''' <summary>
    ''' The default #12:00:00 AM# is Date.MinValue and is taken to mean today. A birth date after
    ''' the reference returns -1. Someone born on 10 May, measured on 9 May 24 years later, first
    ''' gets 24 and then 23, because the anniversary has not yet come.
    ''' </summary>
    Public Function calcola_eta(data_nascita As Date, Optional data_riferimento As Date = #12:00:00 AM#) As Integer

        If data_riferimento = #12:00:00 AM# Then data_riferimento = Today


        If data_nascita > data_riferimento Then
            Return -1
        End If

        Dim eta_differenza As Integer = data_riferimento.Year - data_nascita.Year

        ' Se l'anniversario della data di nascita di questo anno non è ancora passato,
        ' l'età è tecnicamente rimane la differenza degli anni -1
        If data_nascita.Date.AddYears(eta_differenza) > data_riferimento Then eta_differenza -= 1

        Return eta_differenza
    End Function

    ''' <summary>
    ''' Text that IsDate rejects returns -1, the same result as a birth date in the future.
    ''' </summary>
    Public Function calcola_eta(data_nascita As String) As Integer
        If IsDate(data_nascita) Then
            Return calcola_eta(CDate(data_nascita))
        End If
        Return -1
    End Function

    ''' <summary>
    ''' FormD splits an accented letter such as "è" into "e" plus a combining mark. Marks in the
    ''' NonSpacingMark category are dropped, and FormC recomposes what remains. Nothing and "" are
    ''' returned unchanged.
    ''' </summary>
    Public Function RemoveDiacritics(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim normalized = value.Normalize(NormalizationForm.FormD)
        Dim sb = New StringBuilder()
        For i = 0 To normalized.Length - 1
            Dim uc = CharUnicodeInfo.GetUnicodeCategory(normalized(i))
            If uc <> UnicodeCategory.NonSpacingMark Then
                sb.Append((normalized(i)))
            End If
        Next
        Return sb.ToString().Normalize(NormalizationForm.FormC)
    End Function

    ''' <summary>
    ''' Decodes with UTF-8 when no encoding is given.
    ''' </summary>
    Public Function ToStringEncoding(value As Byte(), Optional encoding As System.Text.Encoding = Nothing) As String
        If encoding Is Nothing Then encoding = New System.Text.UTF8Encoding
        Return encoding.GetString(value)
    End Function
    ''' <summary>
    ''' Every character returned by Path.GetInvalidFileNameChars is removed, path separators
    ''' included, so the result suits a single file name but not a full path.
    ''' </summary>
    Public Function RemoveInvalidFilesystemCharacters(value As String) As String
        Return New String(value.Where(Function(c) Not Path.GetInvalidFileNameChars().Contains(c)).ToArray())
    End Function


    ''' <summary>
    ''' Non_Specificato and any undeclared value both map to "".
    ''' </summary>
    Public Function ToStringCode(value As DFDenums.enTipoAccesso) As String
        Select Case value
            Case DFDenums.enTipoAccesso.Prima_visita
                Return "P"
            Case DFDenums.enTipoAccesso.Successive
                Return "S"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Matching is case-sensitive, so "p" leaves myValue unchanged, as does any other unmatched
    ''' string. A Nothing value compares equal to "" in VB and sets Non_Specificato.
    ''' </summary>
    Public Sub FromStringCode(ByRef myValue As DFDenums.enTipoAccesso, value As String)
        Select Case value
            Case ""
                myValue = DFDenums.enTipoAccesso.Non_Specificato
            Case "P"
                myValue = DFDenums.enTipoAccesso.Prima_visita
            Case "S"
                myValue = DFDenums.enTipoAccesso.Successive
        End Select
    End Sub

#Region "Logging"
    ''' <summary>
    ''' Every member body is empty. The properties return Boolean's default, False, and each log
    ''' method discards its arguments.
    ''' </summary>
    Friend Class FakeLogger
        Implements ILog

        Public ReadOnly Property IsFatalEnabled() As Boolean Implements ILog.IsFatalEnabled
            Get
            End Get
        End Property
        Public ReadOnly Property IsDebugEnabled() As Boolean Implements ILog.IsDebugEnabled
            Get
            End Get
        End Property
        Public ReadOnly Property IsErrorEnabled() As Boolean Implements ILog.IsErrorEnabled
            Get
            End Get
        End Property
        Public ReadOnly Property IsWarnEnabled() As Boolean Implements ILog.IsWarnEnabled
            Get
            End Get
        End Property
        Public ReadOnly Property IsInfoEnabled() As Boolean Implements ILog.IsInfoEnabled
            Get
            End Get
        End Property
        Public Sub [Error](message As Object) Implements ILog.[Error]
        End Sub
        Public Sub [Error](message As Object, exception As Exception) Implements ILog.[Error]
        End Sub
        Public Sub ErrorFormat(format As String, ParamArray args As Object()) Implements ILog.ErrorFormat
        End Sub
        Public Sub ErrorFormat(format As String, arg0 As Object) Implements ILog.ErrorFormat
        End Sub
        Public Sub ErrorFormat(format As String, arg0 As Object, arg1 As Object) Implements ILog.ErrorFormat
        End Sub
        Public Sub ErrorFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object) Implements ILog.ErrorFormat
        End Sub
        Public Sub ErrorFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object()) Implements ILog.ErrorFormat
        End Sub
        Public Sub WarnFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object()) Implements ILog.WarnFormat
        End Sub
        Public Sub WarnFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object) Implements ILog.WarnFormat
        End Sub
        Public Sub WarnFormat(format As String, arg0 As Object) Implements ILog.WarnFormat
        End Sub
        Public Sub WarnFormat(format As String, arg0 As Object, arg1 As Object) Implements ILog.WarnFormat
        End Sub
        Public Sub WarnFormat(format As String, ParamArray args As Object()) Implements ILog.WarnFormat
        End Sub
        Public Sub FatalFormat(format As String, ParamArray args As Object()) Implements ILog.FatalFormat
        End Sub
        Public Sub FatalFormat(format As String, arg0 As Object) Implements ILog.FatalFormat
        End Sub
        Public Sub FatalFormat(format As String, arg0 As Object, arg1 As Object) Implements ILog.FatalFormat
        End Sub
        Public Sub FatalFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object) Implements ILog.FatalFormat
        End Sub
        Public Sub FatalFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object()) Implements ILog.FatalFormat
        End Sub
        Public Sub Fatal(message As Object) Implements ILog.Fatal
        End Sub
        Public Sub Fatal(message As Object, exception As Exception) Implements ILog.Fatal
        End Sub
        Public Sub Debug(message As Object, exception As Exception) Implements ILog.Debug
        End Sub
        Public Sub Debug(message As Object) Implements ILog.Debug
        End Sub
        Public Sub DebugFormat(format As String, ParamArray args As Object()) Implements ILog.DebugFormat
        End Sub
        Public Sub DebugFormat(format As String, arg0 As Object) Implements ILog.DebugFormat
        End Sub
        Public Sub DebugFormat(format As String, arg0 As Object, arg1 As Object) Implements ILog.DebugFormat
        End Sub
        Public Sub DebugFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object) Implements ILog.DebugFormat
        End Sub
        Public Sub DebugFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object()) Implements ILog.DebugFormat
        End Sub
        Public Sub Info(message As Object) Implements ILog.Info
        End Sub
        Public Sub Info(message As Object, exception As Exception) Implements ILog.Info
        End Sub
        Public Sub InfoFormat(format As String, arg0 As Object) Implements ILog.InfoFormat
        End Sub
        Public Sub InfoFormat(format As String, arg0 As Object, arg1 As Object) Implements ILog.InfoFormat
        End Sub
        Public Sub InfoFormat(format As String, arg0 As Object, arg1 As Object, arg2 As Object) Implements ILog.InfoFormat
        End Sub
        Public Sub InfoFormat(provider As System.IFormatProvider, format As String, ParamArray args As Object()) Implements ILog.InfoFormat
        End Sub
        Public Sub InfoFormat(format As String, ParamArray args As Object()) Implements ILog.InfoFormat
        End Sub
        Public Sub Warn(message As Object) Implements ILog.Warn
        End Sub
        Public Sub Warn(message As Object, exception As Exception) Implements ILog.Warn
        End Sub
    End Class
#End Region

End Module

''' <summary>
''' Base of SerializableData: turns values into SQL literals for the statements the records build.
''' Shared members only, so nothing of it is serialized with a record. Empty dates (1 Jan 1800 or
''' earlier, the value myDataView gives for a null cell), Guid.Empty, Nothing and DBNull become NULL;
''' text is quoted with '' for each quote.
''' </summary>
<Serializable()>
Public Class ValidateData

    Public Enum enNullable
        No = 0
        Yes = 1
    End Enum

    Public Enum enTruncable
        No = 0
        Yes = 1
    End Enum

    Private Shared ReadOnly dataNulla As New Date(1800, 1, 1)

    Private Shared Function isNull(ByVal value As Object) As Boolean
        Return value Is Nothing OrElse TypeOf value Is DBNull
    End Function

    ''' <summary>
    ''' Quoted text, e.g. O'Neil gives 'O''Neil'. truncable trims the blanks at both ends (as eTrim);
    ''' with nullable Yes an empty text gives NULL, otherwise ''.
    ''' </summary>
    Public Shared Function SQLString(ByVal value As Object, Optional ByVal nullable As enNullable = enNullable.No, Optional ByVal truncable As Boolean = False) As String
        Dim xstr As String
        If isNull(value) Then
            xstr = ""
        ElseIf truncable Then
            xstr = [Global].eTrim(value, 0)
        Else
            xstr = value.ToString
        End If
        If xstr = "" AndAlso nullable = enNullable.Yes Then Return "NULL"
        Return "'" & xstr.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Date and time as '2021-03-05T14:30:00.000' (read the same way by SQL Server in any language).
    ''' </summary>
    Public Shared Function SQLDateTime(ByVal value As Object) As String
        Return SQLDateFormatted(value, "yyyy-MM-dd\THH:mm:ss.fff")
    End Function

    ''' <summary>
    ''' Date only, as '20210305'.
    ''' </summary>
    Public Shared Function SQLDate(ByVal value As Object) As String
        Return SQLDateFormatted(value, "yyyyMMdd")
    End Function

    Private Shared Function SQLDateFormatted(ByVal value As Object, ByVal format As String) As String
        If isNull(value) Then Return "NULL"
        Dim d As Date = CDate(value)
        If d <= dataNulla Then Return "NULL"
        Return "'" & d.ToString(format, CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>
    ''' Guid in braces and upper case, e.g. '{0A1B...}'; Guid.Empty gives NULL.
    ''' </summary>
    Public Shared Function SQLGuid(ByVal value As Object) As String
        If isNull(value) Then Return "NULL"
        Dim g As Guid
        If TypeOf value Is Guid Then
            g = DirectCast(value, Guid)
        ElseIf value.ToString.Trim = "" Then
            Return "NULL"
        Else
            g = New Guid(value.ToString)
        End If
        If g = Guid.Empty Then Return "NULL"
        Return "'{" & g.ToString.ToUpper & "}'"
    End Function

    Public Shared Function SQLInteger(ByVal value As Object) As String
        If isNull(value) Then Return "NULL"
        Return CLng(value).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Decimal point whatever the culture, e.g. 3,5 gives 3.5.
    ''' </summary>
    Public Shared Function SQLDouble(ByVal value As Object) As String
        If isNull(value) Then Return "NULL"
        Return CDbl(value).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' bit value: 1 or 0.
    ''' </summary>
    Public Shared Function SqlBool(ByVal value As Object) As String
        If isNull(value) Then Return "NULL"
        If CBool(value) Then Return "1"
        Return "0"
    End Function

    ''' <summary>
    ''' Flags kept as text: "S" or "N".
    ''' </summary>
    Public Shared Function BoolToString(ByVal value As Boolean) As String
        If value Then Return "S"
        Return "N"
    End Function

    Public Shared Function StringToBool(ByVal value As String) As Boolean
        Return [Global].eTrim(value, 0).ToUpper = "S"
    End Function

    ''' <summary>
    ''' The text compressed with zip.af, in Base64, as a quoted literal; UnzippedBase64StringValue
    ''' gives it back.
    ''' </summary>
    Public Shared Function SQLZippedBase64string(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return SQLString("")
        Return SQLString(Convert.ToBase64String(zip.af(value)))
    End Function

    Public Shared Function UnzippedBase64StringValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Return zip.unzip(Convert.FromBase64String(value), "")
    End Function

    Public Shared Function exceptionDetails2string(ByVal ex As Exception) As String
        Return ex.ToString
    End Function

End Class

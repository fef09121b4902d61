' Extends DataView with accessors that read one cell of row rec by column name and turn DBNull,
' bad types and exceptions into fixed defaults instead of errors. The get…Value methods return
' typed values, the get…Field methods return strings, and the getSQL… methods build SQL literal
' text on top of the …Field methods, using "null" for missing data. Every method catches all
' exceptions, so an out-of-range row or unknown column yields the same default as a null cell.
Imports System.Data
Public Class myDataView
    Inherits System.Data.DataView
#Region " Costruttori "

    Sub New()
    End Sub

    Sub New(ByVal objDataTable As System.Data.DataTable)
        MyBase.New(objDataTable)
    End Sub

#End Region

#Region " Procedure Generiche "

    ''' <summary>
    ''' Reads a binary column and decodes it as ASCII; bytes above 127 do not come back unchanged.
    ''' </summary>
    Function getRtfValue(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            Dim dd As New System.Text.ASCIIEncoding
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return ""
            Dim b() As Byte = Me.Item(rec)(fieldName)
            Dim rtfstr As String = ""
            rtfstr = dd.GetString(b)
            Return rtfstr
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Function getStringValue(ByVal rec As Integer, ByVal fieldName As String, Optional ByVal trimField As Boolean = True) As String
        Try
            ' Checks the column first, so a missing column returns "" without relying on the
            ' catch.
            If Me.Table.Columns.Contains(fieldName) = True Then
                If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return ""
                ' Byte arrays are decoded as ASCII and returned untrimmed, even when trimField is
                ' True.
                If Me.Item(rec)(fieldName).GetType Is GetType(Byte()) Then
                    Dim dd As New System.Text.ASCIIEncoding
                    Dim b() As Byte = Me.Item(rec)(fieldName)
                    Dim rtfstr As String = ""
                    rtfstr = dd.GetString(b)
                    Return rtfstr
                End If
                If trimField Then Return Trim(Me.Item(rec)(fieldName))
                Return Me.Item(rec)(fieldName)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns Long despite the name; non-numeric cells give 0, which cannot be told apart from a
    ''' stored zero.
    ''' </summary>
    Function getIntegerValue(ByVal rec As Integer, ByVal fieldName As String) As Long
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return 0
            If IsNumeric(Me.Item(rec)(fieldName)) Then Return Me.Item(rec)(fieldName)
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Function getDateTimeValue(ByVal rec As Integer, ByVal fieldName As String) As Date
        Try
            ' The string literal is converted to Date on return, giving 1 January 1800 as the
            ' sentinel for missing or unreadable dates.
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return "01/01/1800"
            Return Me.Item(rec)(fieldName)
        Catch ex As Exception
            Return "01/01/1800"
        End Try
    End Function
    Function getDoubleValue(ByVal rec As Integer, ByVal fieldName As String) As Double
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return 0
            ' CDbl runs before IsNumeric, so a non-numeric cell throws inside CDbl and the catch
            ' returns 0.
            If IsNumeric(CDbl(Me.Item(rec)(fieldName))) Then Return Me.Item(rec)(fieldName)
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Function getGuidValue(ByVal rec As Integer, ByVal fieldName As String) As Guid
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return Guid.Empty
            Return Me.Item(rec)(fieldName)
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    Function getIdentifierField(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return ""
            Return Me.Item(rec)(fieldName).ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Function getStringField(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return ""
            Return Trim(Me.Item(rec)(fieldName))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Formats a date as yyyyMMdd with zero padding, so month 3 becomes "03"; years before 1800
    ''' give "", which keeps the sentinel out of generated text.
    ''' </summary>
    Function getDateTimeField(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return ""
            If IsDate(Me.Item(rec)(fieldName)) Then
                Dim tempDate As Date = Me.Item(rec)(fieldName)
                If tempDate.Year >= 1800 Then
                    Dim xdate As String = Right("0000" & tempDate.Year.ToString, 4)
                    xdate &= Right("00" & tempDate.Month.ToString, 2)
                    xdate &= Right("00" & tempDate.Day.ToString, 2)
                    Return xdate
                End If
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Function getIntegerField(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return ""
            ' The numeric text is converted to Long and then back to a string for the return
            ' value, so leading zeros and surrounding spaces are dropped.
            If IsNumeric(Trim(Me.Item(rec)(fieldName))) Then Return CLng(Trim(Me.Item(rec)(fieldName)))
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Function getDoubleField(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return ""
            ' The Double is turned back into a string using the current culture, so the decimal
            ' separator may be a comma; getSQLDouble deals with that.
            If IsNumeric(Trim(Me.Item(rec)(fieldName))) Then Return CDbl(Trim(Me.Item(rec)(fieldName)))
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Function getBoolField(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return ""
            ' Any non-zero value maps to "S" and zero to "N"; a value that cannot be converted to
            ' Integer falls to the catch and gives "".
            If CInt(Me.Item(rec)(fieldName)) = 0 Then
                Return "N"
            Else
                Return "S"
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Wraps the yyyyMMdd text in quotes, or returns the unquoted word null for missing or pre-1800
    ''' dates.
    ''' </summary>
    Function getSQLDateTime(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            Dim xstr As String = getDateTimeField(rec, fieldName)
            If xstr = "" Then Return "null"
            Return "'" & xstr & "'"
        Catch ex As Exception
            Return "null"
        End Try
    End Function
    Function getSQLInteger(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            Dim xstr As String = getIntegerField(rec, fieldName)
            If xstr = "" Then Return "null"
            ' The minus sign is removed only for the numeric check and kept for the conversion, so
            ' "-12" passes as "12" and is returned as -12, converted back to text.
            If IsNumeric(xstr.Replace("+", "").ToString.Replace("-", "").Replace("/", "").Replace("*", "")) Then Return CLng(xstr.Replace("+", "").ToString.Replace("/", "").Replace("*", ""))
            Return "null"
        Catch ex As Exception
            Return "null"
        End Try
    End Function

    Function getSQLDouble(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            Dim xstr As String = getDoubleField(rec, fieldName)
            If xstr = "" Then Return "null"
            ' Replaces a comma with a dot, so "3,5" from a comma-decimal culture becomes the
            ' literal 3.5.
            If IsNumeric(xstr.Replace("+", "").ToString.Replace("-", "").Replace("/", "").Replace("*", "")) Then Return xstr.Replace(",", ".").ToString.Replace("+", "").Replace("/", "").Replace("*", "")
            Return "null"
        Catch ex As Exception
            Return "null"
        End Try
    End Function
    ''' <summary>
    ''' Doubles single quotes before quoting, so O'Neil becomes 'O''Neil'; an empty or null cell
    ''' gives null rather than ''.
    ''' </summary>
    Function getSQLString(ByVal rec As Integer, ByVal fieldName As String, Optional ByVal trim As Boolean = False) As String
        Try
            Dim xstr As String
            If trim Then
                xstr = eTrim(getStringField(rec, fieldName), 0).Replace("'", "''")
            Else
                xstr = getStringField(rec, fieldName).Replace("'", "''")
            End If

            If xstr = "" Then Return "null"
            Return "'" & xstr & "'"
        Catch ex As Exception
            Return "null"
        End Try
    End Function

    Function getSQLRowGuid(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            ' A null or unreadable cell gives the same braced literal as an empty Guid, never the
            ' word null.
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return "'{00000000-0000-0000-0000-000000000000}'"
            Dim xstr As String = "'{" & CType(Me.Item(rec)(fieldName), Guid).ToString & "}'"
            Return xstr
        Catch ex As Exception
            Return "'{00000000-0000-0000-0000-000000000000}'"
        End Try
    End Function
    ''' <summary>
    ''' Produces 'S', 'N' or null, following getBoolField.
    ''' </summary>
    Function getSQLBool(ByVal rec As Integer, ByVal fieldName As String) As String
        Try
            Dim xstr As String = getBoolField(rec, fieldName)
            If xstr = "" Then Return "null"
            Return "'" & xstr & "'"
        Catch ex As Exception
            Return "null"
        End Try
    End Function

    Function getDateFormatField(ByVal rec As Integer, ByVal fieldName As String) As DateTime
        Try
            If Me.Item(rec)(fieldName) Is System.DBNull.Value Then Return "01/01/1800"
            ' Non-date text gives the same 1800 sentinel as a null cell, without throwing.
            If IsDate(Me.Item(rec)(fieldName)) = False Then Return "01/01/1800"
            Return CDate(Me.Item(rec)(fieldName))
        Catch ex As Exception
            Return "01/01/1800"
        End Try
    End Function
    ''' <summary>
    ''' Returns the cell value unconverted when it reads as a date, else DBNull.Value, so the result
    ''' can be passed straight into a parameter or row field.
    ''' </summary>
    Function getDateFormatField_seltaren(ByVal rec As Integer, ByVal fieldName As String) As Object
        Try
            If IsDate(Me.Item(rec)(fieldName)) = True Then Return Me.Item(rec)(fieldName)
            Return DBNull.Value
        Catch ex As Exception
            Return DBNull.Value
        End Try
    End Function

#End Region

End Class

''' <summary>
''' Manages one SQL Server extended property on a dbo-schema table, whose table and property name
''' are fixed at construction. addProperty, updateProperty and deleteProperty run the matching
''' system stored procedures through DB.ExecCommand, while getProperty reads the value back with
''' fn_listextendedproperty. Single quotes in names and values are doubled before being placed into
''' the SQL literals. rc holds the last result and starts at "NF".
''' </summary>
Public Class table_extended_property
    Inherits SerializableData
    Dim name, valore, table As String
    Public rc As String = ""
    ''' <summary>
    ''' Declared without As, so this property returns Object.
    ''' </summary>
    Public ReadOnly Property nome_proprietà
        Get
            Return name
        End Get
    End Property
    Public ReadOnly Property nome_tabella
        Get
            Return table
        End Get
    End Property
    Public Property valore_proprietà As String
        Get
            Return valore
        End Get
        Set(value As String)
            valore = value
        End Set
    End Property
    ''' <summary>
    ''' The copy gets the same table, name and value, but its rc starts over at "NF"; DB is not
    ''' used.
    ''' </summary>
    Public Function clone(ByRef DB As SQL) As table_extended_property
        Dim TRS As New table_extended_property(table, name)
        TRS.name = name
        TRS.valore = valore
        Return TRS
    End Function

    Public Sub New(ByRef table_name As String, ByRef property_name As String)
        name = property_name
        valore = ""
        table = table_name
        rc = "NF"
    End Sub
    Public Function addProperty(ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        ' The 7500 limit is checked on the trimmed value, but the untrimmed value is sent, so 7500
        ' characters plus trailing spaces still pass.
        If table.Trim.Length = 0 Then Return "Il nome della tabella non può essere vuoto"
        If name.Trim.Length = 0 Then Return "Il nome della proprietà non può essere vuoto"
        If valore.Trim.Length > 7500 Then Return "La lunghezza della proprietà non può superare 7500 caratteri"
        ' Doubling quotes keeps a value such as it's valid inside N'...' as it''s.
        Dim Strsql = "sys.sp_addextendedproperty @name=N'" & Replace(name, "'", "''") & "', @value=N'" & valore.Replace("'", "''") & "' , @level0type=N'SCHEMA',@level0name=N'dbo', @level1type=N'TABLE',@level1name=N'" & Replace(table, "'", "''") & "'"
        rc = DB.ExecCommand(Strsql)
        Return rc
    End Function
    Public Function updateProperty(ByRef DB As SQL) As String
        Dim Strsql As String = "sp_updateextendedproperty @name=N'" & Replace(name, "'", "''") & "',@value=N'" & Replace(valore_proprietà, "'", "''") & "',@level0type=N'SCHEMA',@level0name=N'dbo', @level1type=N'TABLE',@level1name=N'" & Replace(table, "'", "''") & "'"
        rc = DB.ExecCommand(Strsql)
        Return rc
    End Function
    Public Function deleteProperty(ByRef DB As SQL) As String
        Dim Strsql As String = "sp_dropextendedproperty @name=N'" & Replace(name, "'", "''") & "',@level0type=N'SCHEMA',@level0name=N'dbo', @level1type=N'TABLE',@level1name=N'" & Replace(table, "'", "''") & "'"
        rc = DB.ExecCommand(Strsql)
        Return rc
    End Function
    Public Function getProperty(ByRef DB As SQL) As String
        ' The null level-2 arguments restrict the lookup to properties on the table itself, not on
        ' its columns.
        Dim Strsql As String = "select name, value from fn_listextendedproperty  ('" & Replace(name, "'", "''") & "','SCHEMA','dbo', 'TABLE','" & Replace(table, "'", "''") & "', null, null)"
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, Strsql, table)
        If rc <> "OK" Then Return rc
        ' Only the first row is used; name is overwritten with the name the function returned.
        If Dw.Count > 0 Then
            name = Dw(0)!name
            valore = Dw.getStringValue(0, "value")
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
End Class

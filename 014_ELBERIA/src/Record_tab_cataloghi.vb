' Maps one row of tab_cataloghi (catalogo, versione, versione_estesa, protetto) to public fields
' and persists it by rowguid through the SQL object given to each call. Insert creates a row with
' only the key, then Update and UpdateNet write the other columns. Lookups by key or by catalogue
' code go through Read, which loads the first row returned into the fields. The status of the last
' call is kept in rc.
Option Explicit On 
Imports System

Public Class Record_tab_cataloghi
    Inherits SerializableData
    Public rowguid As Guid
    Public catalogo As String
    Public versione As String
    Public versione_estesa As String
    Public protetto As String

    ''' <summary>
    ''' Holds "OK", "NF" or the error text from the last SQL call, and is left out of XML
    ''' serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public rc As String

    Public Function clone(ByVal DB As SQL) As Record_tab_cataloghi
        Dim c As Record_tab_cataloghi = shallowCopy()
        Return c
    End Function

    Public Sub New()
        rowguid = Guid.NewGuid()
        catalogo = ""
        versione = ""
        versione_estesa = ""
        ' A new record starts with protetto set to "N", and UpdateNet writes that value unless the
        ' caller changes it.
        protetto = "N"
        rc = "NF"
    End Sub



    ''' <summary>
    ''' The INSERT carries only rowguid; the other columns are filled by the Update that follows.
    ''' When that Update fails, the row remains with only its key.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        Dim strSQL As String
        strSQL = "INSERT tab_cataloghi (rowguid) VALUES('" & rowguid.ToString & "')"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        rc = Update(DB)
        Return rc
    End Function
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim sql As String
        sql = "INSERT tab_cataloghi (rowguid) VALUES('" & rowguid.ToString & "')"
        rc = DB.execCommand_SQL(sql)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB)
        Return rc
    End Function

    Public Function Update(ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = UpdateNet(DB)

        Return rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL) As String
        Dim sql As String
        sql = "UPDATE tab_cataloghi set catalogo = " & ValidateData.SQLString(catalogo) & _
        ",versione = " & ValidateData.SQLString(versione) & _
        ",versione_estesa = " & ValidateData.SQLString(versione_estesa) & _
        ",protetto = " & ValidateData.SQLString(protetto) & _
        " WHERE rowguid = '" & rowguid.ToString & "'"
        rc = DB.execCommand_SQL(sql)
        Return rc
    End Function

    ''' <summary>
    ''' Removes the row by rowguid and returns that statement's status. No row is written to
    ''' seltaren_cancellazioni, and tipo_canc is not used in the statement.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String
        Dim sql As String
        sql = "DELETE FROM tab_cataloghi " & " WHERE rowguid = '" & rowguid.ToString & "'"
        rc = DB.execCommand_SQL(sql)

        Return rc
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim sql As String
        sql = "SELECT * FROM tab_cataloghi WHERE rowguid = '" & _rowguid.ToString & "'"
        rc = Read(sql, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Looks up a catalogue by its catalogo code. When several rows share the code, only the first
    ''' one returned is loaded.
    ''' </summary>
    Public Function ReadByCodiceCatalogo(ByVal Codice As String, ByRef DB As SQL) As String
        Dim sql As String
        sql = "SELECT * FROM tab_cataloghi WHERE catalogo = " & ValidateData.SQLString(Codice)
        rc = Read(sql, DB)
        Return rc
    End Function

    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_cataloghi", Dw)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Load_Record(Dw)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Copies row 0 into the fields and gives "OK", or gives "NF" when the view is empty, leaving
    ''' the fields unchanged.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then
            rowguid = CType(Dw(0).Item("rowguid"), Guid)
            catalogo = Dw.getStringValue(0, "catalogo", True)
            versione = Dw.getStringValue(0, "versione", True)
            versione_estesa = Dw.getStringValue(0, "versione_estesa", True)
            protetto = Dw.getStringValue(0, "protetto", True)
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
End Class

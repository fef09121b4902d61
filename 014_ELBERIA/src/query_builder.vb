Option Explicit On
Imports Microsoft.VisualBasic

Imports System
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Collections.Generic

''' <summary>
''' Classe per la composizione di query di insert e update
''' Utilizzare la proprieta' campi per assegnare i valori 
''' campi.Add("nome campo","valore 'xxxx'")
''' quindi chiamare upsertQuery("NOMEtabella")
''' </summary>
''' <remarks>I valori assegnati ValueX contengono gia' le quotature</remarks>
Public Class query_builder
    ''' <summary>
    ''' Iteration order of this dictionary sets the column order in both the UPDATE SET list and the
    ''' INSERT column and value lists; values are pasted in verbatim.
    ''' </summary>
    Public campi As New Dictionary(Of String, String)

    Public Function upsertQuery(ByVal tableName As String, Optional ByVal where_clause As String = "", Optional ByVal setIdentityInsertON As Boolean = False) As String
        Dim qy As String = ""
        qy = updateQuery(tableName, where_clause) & ";"
        qy += vbCrLf & " IF @@ROWCOUNT=0 AND @@ERROR=0" & vbCrLf & " BEGIN" & vbCrLf
        qy += insertQuery(tableName, setIdentityInsertON) & ";" & vbCrLf & " END"

        Return qy
    End Function

    Public Function updateQuery(ByVal tableName As String, Optional ByVal where_clause As String = "") As String
        Dim qy As String = ""
        Dim guid_value As String = ""
        For Each kvp As KeyValuePair(Of String, String) In Me.campi
            Dim field As String = Me.checkFieldName(kvp.Key)
            Dim valuex As String = kvp.Value
            ' The rowguid entry is kept out of the SET list and kept as the key for the default
            ' WHERE, whether the caller wrote "rowguid" or "[rowguid]".
            If field <> "[rowguid]" Then
                If qy <> "" Then qy &= ", "
                qy &= field & " = " & valuex
            Else
                guid_value = valuex
            End If
        Next
        ' With no where clause and no rowguid entry, guid_value stays empty, so nothing follows
        ' the equals sign.
        If where_clause = "" Then
            qy = "UPDATE " & tableName & " set " & qy & " WHERE rowguid = " & guid_value
        Else
            qy = "UPDATE " & tableName & " set " & qy & " WHERE " & where_clause
        End If
        Return qy

    End Function

    Public Function insertQuery(ByVal tableName As String, Optional ByVal setIdentityInsertON As Boolean = False) As String
        Dim qy1 As String = "", qy2 As String = ""
        Dim ciclo As Integer = 0
        ' Unlike the UPDATE, every entry, rowguid included, becomes a column here.
        For Each kvp As KeyValuePair(Of String, String) In Me.campi

            qy1 &= Me.checkFieldName(kvp.Key)
            qy2 &= kvp.Value

            ' The counter puts a comma after every pair except the last, so both lists always have
            ' the same number of items.
            If ciclo < campi.Count - 1 Then
                qy1 &= ","
                qy2 &= ","
            End If
            ciclo += 1
        Next
        Dim qy3 As String = "INSERT INTO " & tableName & " (" & qy1 & ") VALUES (" & qy2 & ")"

        ' The ON/OFF pair around the INSERT lets explicit values go into an identity column, and
        ' OFF is reset within the same batch.
        If setIdentityInsertON Then
            Return "SET IDENTITY_INSERT " & tableName & " ON;" & vbCrLf & qy3 & ";" & vbCrLf & "SET IDENTITY_INSERT " & tableName & " OFF"
        Else
            Return qy3
        End If
    End Function

    Private Function checkFieldName(ByVal campo As String) As String
        ' Any leading "[" and trailing "]" are stripped before wrapping, so "nome" and "[nome]"
        ' both become "[nome]".
        Return "[" & eTrim(campo, 0).TrimStart("["c).TrimEnd("]"c) & "]"
    End Function

End Class

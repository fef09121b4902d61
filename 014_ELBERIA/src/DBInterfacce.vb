' Describes contracts for records kept in database tables. IClinicalRecord exposes only a Guid key
' and cloning. INetRecord adds a table name, a row Guid, insert, update and sync stamps, and load,
' save and delete operations that take an SQL object by reference and return a String.
Imports System.ComponentModel
Imports ELBERIA.com.cysalin.web

Public Interface IClinicalRecord
    Property codice As Guid
    Function clone() As Object

End Interface
Public Interface INetRecord

    ReadOnly Property TableName() As String

    Property rowguid As Guid

    Property inserimento_data As Date
    Property inserimento_medico As String

    Property aggiornamento_data As Date
    Property aggiornamento_medico As String
    Property ultima_sincronizzazione As Date
    Property rc As String

    Function InsertNet(ByRef DB As SQL) As String
    Function UpdateNet(ByRef DB As SQL) As String

    Function ReadByGuid(_rowguid As Guid, ByRef DB As SQL) As String
    Function Load_Record(Dw As myDataView, ByRef DB As SQL, Optional riga As Integer = 0) As String
    Function clone() As Object

    Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String

    Sub code()
    Sub decode()
End Interface

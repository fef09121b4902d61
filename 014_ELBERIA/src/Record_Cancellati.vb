Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic
Public Class Record_Cancellati : Inherits SerializableData : Implements INetRecord

    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property tabella As String
    Public Property rowguid_cancellato As Guid
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    ''' <summary>
    ''' These exist only to satisfy INetRecord. Nothing in this class assigns them, so they keep
    ''' their default values.
    ''' </summary>
    Private Property INetRecord_aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Private Property INetRecord_aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    Public Property tipo_cancellazione As String
    Public Const TableName As String = "seltaren_cancellazioni"

    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return TableName
        End Get
    End Property


    <System.Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc

    Sub New()
        rowguid = Guid.NewGuid
        tabella = ""
        rowguid_cancellato = Guid.Empty
        inserimento_medico = ""
        inserimento_data = Now
        ' Written as a Date literal, so no string-to-date conversion is involved.
        ultima_sincronizzazione = #1/1/1800#
        tipo_cancellazione = ""
        rc = "NF"
    End Sub
    Public Sub code() Implements INetRecord.code


    End Sub


    Public Sub decode() Implements INetRecord.decode

    End Sub


    ''' <summary>
    ''' Defaults inserimento_medico to the current user. ultima_sincronizzazione is not in the
    ''' column list, so the object's value is never stored.
    ''' </summary>
    Function Insert(ByRef DB As SQL) As String
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim sql As String = "INSERT seltaren_cancellazioni (rowguid,tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" _
         & "'{" & rowguid.ToString() & "}'" _
       & "," & SQLString(tabella) _
       & ",'{" & rowguid_cancellato.ToString() & "}'" _
      & "," & SQLDateTime(inserimento_data) _
      & "," & SQLString(inserimento_medico) _
       & "," & SQLString(tipo_cancellazione) & ")"
        rc = DB.ExecCommand(sql)
        Return rc
    End Function


    ''' <summary>
    ''' Has no extra steps. The interface call runs through iInsertNet and this method to Insert, so
    ''' network and local inserts are identical.
    ''' </summary>
    Function InsertNet(ByRef DB As SQL) As String
        rc = Insert(DB)
        Return rc

    End Function

    Function ReadByGuid(_rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_cancellazioni WHERE rowguid = '{" & _rowguid.ToString() & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function


    ''' <summary>
    ''' Returns getView's error unchanged, "NF" when no row matches, and otherwise the result of
    ''' Load_Record for row 0.
    ''' </summary>
    Private Function Read(strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB)
        Else
            rc = "NF"
        End If

        Return rc

    End Function

    ''' <summary>
    ''' Only checks that the view is not empty, so riga must be in range.
    ''' </summary>
    Function Load_Record(Dw As myDataView, ByRef DB As SQL, Optional riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = CType(Dw(riga)("rowguid"), Guid)
            tabella = Dw.getStringValue(riga, "tabella", True)
            ' A null rowguid_cancellato leaves the field as it was. On a fresh object that is
            ' Guid.Empty, but a reused object keeps its earlier value.
            If Not IsDBNull(Dw(riga)("rowguid_cancellato")) Then
                rowguid_cancellato = CType(Dw(riga)("rowguid_cancellato"), Guid)
            End If
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            tipo_cancellazione = Dw.getStringValue(riga, "tipo_cancellazione", True)
            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc

    End Function

    ''' <summary>
    ''' tipo_canc is accepted for the interface but not used. Deleting a deletion record writes no
    ''' further record and no log entry.
    ''' </summary>
    Function Delete(ByRef DB As SQL, ByVal Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Dim sql As String = "DELETE FROM seltaren_cancellazioni  WHERE rowguid = '{" & rowguid.ToString() & "}'"

        rc = DB.ExecCommand(sql)
        Return rc
    End Function

    ''' <summary>
    ''' Makes a shallow copy of the record's fields.
    ''' </summary>
    Function clone() As Object Implements INetRecord.clone
        Return MyBase.MemberwiseClone
    End Function

    Function iInsertNet(ByRef DB As SQL) As String

        Return InsertNet(DB)

    End Function


    Private Function INetRecord_InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return iInsertNet(DB)
    End Function


    ''' <summary>
    ''' Runs no SQL and always returns "OK". No member of this class changes an existing row.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return "OK"
    End Function
End Class

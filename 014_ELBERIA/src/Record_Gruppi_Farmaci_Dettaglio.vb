' Maps one row of the seltaren_gruppi_farmaci_dettaglio table to an object that inserts, updates,
' deletes and reloads itself through an SQL wrapper, keeping the last status string ("OK", "NF" or
' whatever the wrapper returns) in rc. Inserting takes two steps: a short INSERT of the key and
' creation audit fields, then an UPDATE by rowguid that writes every other column. Deleting
' removes the row and then logs it in seltaren_cancellazioni. Reading runs ReadByGuid, then Read,
' then Load_Record. Each statement is built by joining strings, with ValidateData helpers
' formatting each value.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Xml

Public Class Record_Gruppi_Farmaci_Dettaglio
    Inherits SerializableData
    Implements INetRecord

#Region "Proprieta"
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property id As System.Guid
    Public Property nome As String
    Public Property codice_aic As String
    Public Property ssn As String
    Public Property prezzo As Double
    Public Property inserimento_data As System.DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As System.DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As System.DateTime Implements INetRecord.ultima_sincronizzazione
#End Region

    ''' <summary>
    ''' Used in every statement this class builds, as the view name passed to getView and as the
    ''' table name logged on delete.
    ''' </summary>
    Public Const TableName As String = "seltaren_gruppi_farmaci_dettaglio"

    ''' <summary>
    ''' Returns the field copied from TableName in the constructor, not the constant itself.
    ''' </summary>
    Private ReadOnly Property iTableName As String Implements INetRecord.TableName
        Get
            Return Me._myTableName
        End Get
    End Property


#Region "Metodi"
    Public Sub code() Implements INetRecord.code
    End Sub

    Public Sub decode() Implements INetRecord.decode

    End Sub
#End Region

#Region "Costruttore"
    ''' <summary>
    ''' Each new instance gets a fresh random rowguid, so it names a new row until Load_Record
    ''' overwrites it. rc starts as "NF" until a read or write sets it.
    ''' </summary>
    Public Sub New()
        Me._myTableName = TableName
        Me.rowguid = Guid.NewGuid
        Me.id = Guid.Empty
        Me.nome = ""
        Me.codice_aic = ""
        Me.ssn = ""
        Me.prezzo = 0
        Me.inserimento_medico = ""
        Me.aggiornamento_medico = ""
        Me.inserimento_data = Now
        Me.aggiornamento_data = Now
        Me.ultima_sincronizzazione = CDate("01/01/1800")
        Me.rc = "NF"
    End Sub
#End Region

#Region "Metodi Sincro"

#Region "I N S E R T    R E C O R D"
    ''' <summary>
    ''' Fills inserimento_medico with the current user only when it is blank. On "OK" the row is
    ''' completed by Update, which also stamps aggiornamento_data and aggiornamento_medico. Any
    ''' other status is returned with no update tried.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim SQLString As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) " & _
            "VALUES(" & _
            "'{" & Me.rowguid.ToString & "}'," & _
            ValidateData.SQLDateTime(Me.inserimento_data) & "," & _
            ValidateData.SQLString(Me.inserimento_medico) & _
            ")"

        Me.rc = DB.ExecCommand(SQLString)
        If Me.rc = "OK" Then
            Me.rc = Me.Update(DB)
            Return Me.rc
        Else
            Return Me.rc
        End If

    End Function

        ''' <summary>
        ''' Same two-step insert as Insert, but every audit field is written exactly as the object
        ''' holds it, with none replaced by the current user or time.
        ''' </summary>
        Public Function InsertNet(ByRef DB As SQL) As String
            Dim SQLString As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico) " & _
                "VALUES(" & _
                "'{" & Me.rowguid.ToString & "}'," & _
                ValidateData.SQLDateTime(Me.inserimento_data) & "," & _
                ValidateData.SQLString(Me.inserimento_medico) & _
                ")"

        Me.rc = DB.ExecCommand(SQLString)
        If Me.rc = "OK" Then
            Me.rc = Me.UpdateNet(DB, False)
            Return Me.rc
        Else
            Return Me.rc
        End If
    End Function

#End Region

#Region "U P D A T E    R E C O R D"
    ''' <summary>
    ''' Stamps the update audit fields with now and the current user, then writes all columns
    ''' through UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        Me.rc = Me.UpdateNet(DB, False)
        Return Me.rc
    End Function

    ''' <summary>
    ''' Overwrites every data and audit column of the row matching rowguid and clears
    ''' token_postazione. With return_script True, the statement is returned with a trailing ";" and
    ''' is not run, and rc keeps its previous value.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim SQLString As String = ""

        Dim ss As String = ""
        ' ultima_sincronizzazione is written (as the current time) only when Archivio_Rete is
        ' non-empty; otherwise that column is left as it is. The object's own
        ' ultima_sincronizzazione property is not changed either way.
        If DB.Archivio_Rete <> "" Then
            ss = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        SQLString = "UPDATE " & TableName & " set " & _
            "id = " & ValidateData.SQLGuid(Me.id) & "," & _
            "nome = " & ValidateData.SQLString(Me.nome) & "," & _
            "codice_aic = " & ValidateData.SQLString(Me.codice_aic) & "," & _
            "ssn = " & ValidateData.SQLString(Me.ssn) & "," & _
            "prezzo = " & ValidateData.SQLDouble(Me.prezzo) & "," & _
            "inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & "," & _
            "inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico) & "," & _
            "aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & _
            "aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico) & "," & _
            "token_postazione = ''" & ss & " WHERE " & _
            "rowguid = '{" & Me.rowguid.ToString & "}'"

        If return_script Then
            SQLString &= ";"
            Return SQLString
        End If

        Me.rc = DB.ExecCommand(SQLString)
        Return Me.rc
    End Function
#End Region

#Region "D E L E T E     R E C O R D"
    ''' <summary>
    ''' The audit fields are stamped first so the log row records when and by whom the delete ran.
    ''' If the DELETE does not return "OK", no log row is written. Otherwise the status of the log
    ''' insert is returned. tipo_canc is stored as the deletion type.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim SQLString As String = "DELETE FROM " & TableName & _
            "  WHERE " & _
            "rowguid = '{" & Me.rowguid.ToString & "}'"

        Me.rc = DB.ExecCommand(SQLString)
        If Me.rc = "OK" Then
            SQLString = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & _
                ValidateData.SQLString(TableName) & "," & _
                ValidateData.SQLGuid(Me.rowguid) & "," & _
                ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & _
                ValidateData.SQLString(Me.aggiornamento_medico) & "," & _
                ValidateData.SQLString(tipo_canc) & ")"

            Me.rc = DB.ExecCommand(SQLString)
            Return Me.rc
        Else
            Return Me.rc
        End If
    End Function
#End Region

#Region "L E T T U R A   D E L   R E C O R D"
    ''' <summary>
    ''' Loads the first row whose rowguid matches. Returns "NF" when none does.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim SQLString As String = "SELECT * FROM " & TableName & " WHERE " & _
            "rowguid = '{" & _rowguid.ToString & "}'"

        Me.rc = Me.Read(SQLString, DB)
        Return Me.rc
    End Function

    ''' <summary>
    ''' A status other than "OK" from getView is passed back unchanged, and the object's fields stay
    ''' as they were.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing

        Me.rc = DB.getView(Dw, strSQL, TableName)
        If Me.rc <> "OK" Then
            Return Me.rc
        Else
            If Dw.Count > 0 Then
                Me.rc = Me.Load_Record(Dw, DB)
            Else
                Me.rc = "NF"
            End If
            Return Me.rc
        End If

    End Function

    ''' <summary>
    ''' riga picks the row, 0 by default. rowguid is cast directly, so that column must not be null.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            Me.rowguid = DirectCast(Dw(riga)("rowguid"), System.Guid)
            ' A null id leaves the current value in place, for example Guid.Empty from the
            ' constructor.
            If Not IsDBNull(Dw(riga)("id")) Then
                Me.id = DirectCast(Dw(riga)("id"), System.Guid)
            End If
            Me.nome = Dw.getStringValue(riga, "nome")
            Me.codice_aic = Dw.getStringValue(riga, "codice_aic")
            Me.ssn = Dw.getStringValue(riga, "ssn")
            Me.prezzo = Dw.getDoubleValue(riga, "prezzo")
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            Me.rc = "OK"
        Else
            Me.rc = "NF"
        End If
        Return Me.rc
    End Function
#End Region

#Region "Clone"
    ''' <summary>
    ''' Shallow copy. Every field is a value type or an immutable String, so changing the copy's
    ''' properties does not alter the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return MemberwiseClone()
    End Function
#End Region

#End Region

    Private _myTableName As String

    ''' <summary>
    ''' Gives the interface's InsertNet access to the public InsertNet above.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB)
    End Function

    ''' <summary>
    ''' The interface overload, with no script option: it always runs the statement.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False)
    End Function

    ''' <summary>
    ''' Keeps the status string out of the XML produced by XmlSerializer, so only the row data is
    ''' serialized.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property rc() As String Implements INetRecord.rc
End Class

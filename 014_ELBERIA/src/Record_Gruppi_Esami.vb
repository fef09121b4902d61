' Maps one row of seltaren_gruppi_esami, a nome and a nota with insertion and update stamps, to an
' object and writes it back with SQL text built through ValidateData helpers. Insert writes a row
' holding only rowguid and the insertion fields, then Update and UpdateNet fill the rest with an
' UPDATE keyed on rowguid; no duplicate check runs first. Each call returns its status and also
' keeps it in rc.
Imports System.Xml.Serialization
''' <summary>
''' Record of the seltaren_gruppi_esami table. It has no encoded fields, so on a network archive its text
''' is stored as it is.
''' </summary>
Public Class Record_Gruppi_Esami
    Inherits SerializableData
    Implements INetRecord

    Public Const TableName As String = "seltaren_gruppi_esami"
    Private ReadOnly Property myTableName() As String Implements ELBERIA.INetRecord.TableName
        Get
            Return TableName
        End Get
    End Property

    ''' <summary>
    ''' inserimento_data starts at the current time. A caller or Load_Record may replace it, and Insert
    ''' writes whatever value it holds.
    ''' </summary>
    Public Sub New()
        ' inizializza record vuoto con valori di default
        Me.rowguid = Guid.NewGuid
        Me.nome = ""
        Me.nota = ""
        Me.inserimento_medico = ""
        Me.aggiornamento_medico = ""
        Me.inserimento_data = Now
        Me.aggiornamento_data = Now
        Me.ultima_sincronizzazione = CDate("01/01/1800")
        Me.rc = "NF"
    End Sub

    ''' <summary>
    ''' Left empty because nothing is encoded; it meets the INetRecord contract, and no method of
    ''' this class calls it or decode.
    ''' </summary>
    Sub code() Implements INetRecord.code
    End Sub

    Sub decode() Implements INetRecord.decode
    End Sub

    Public Function Insert(ByRef DB As SQL) As String
        ' inserimento_medico defaults to the current user only when it is empty.
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If

        Dim strSQL As String
        ' Only the key and the insertion fields go in; Update fills the rest, so a failure there
        ' leaves a row with just these three columns set.
        strSQL = "INSERT seltaren_gruppi_esami (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico) & ")"

        Me.rc = DB.ExecCommand(strSQL)
        If Me.rc <> "OK" Then Return Me.rc

        Me.rc = Me.Update(DB)

        Return Me.rc
    End Function
    ''' <summary>
    ''' Works like Insert, but it writes inserimento_medico and the update stamps exactly as the
    ''' object holds them.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String

        Dim strSQL As String
        strSQL = "INSERT seltaren_gruppi_esami (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico) & ")"

        Me.rc = DB.ExecCommand(strSQL)
        If Me.rc <> "OK" Then Return Me.rc

        Me.rc = Me.UpdateNet(DB, False)

        Return Me.rc
    End Function
    ''' <summary>
    ''' Stamps the current time and user as the last update, then runs the statement built by
    ''' UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String

        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        Me.rc = Me.UpdateNet(DB, False)

        Return Me.rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False) As String

        Dim sync As String = ""
        ' On a network archive the statement also sets ultima_sincronizzazione to the current
        ' time; nome and nota are written unencoded in both cases.
        If DB.Archivio_Rete <> "" Then
            sync = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        Dim strSQL As String
        ' Every column is rewritten, the insertion fields included, and token_postazione is
        ' cleared on each update.
        strSQL = "UPDATE seltaren_gruppi_esami set nome = " & ValidateData.SQLString(Me.nome) & ",nota = " & ValidateData.SQLString(Me.nota) & ",inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & ",inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico) & ",aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & ",aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico) & ",token_postazione = ''" & sync & " WHERE rowguid = '{" & Me.rowguid.ToString & "}'"

        ' With return_script the statement is returned with a trailing semicolon and is not run,
        ' so rc keeps its previous value.
        If return_script Then
            Return strSQL & ";"
        Else
            Me.rc = DB.ExecCommand(strSQL)
            Return Me.rc
        End If

    End Function
    ''' <summary>
    ''' The row is removed first. The seltaren_cancellazioni entry is written only when the delete
    ''' returns "OK". It records this time, the current user and tipo_canc, which is "AUT" when not
    ''' given.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        ' These fields change before the delete runs, so they are overwritten even when the delete
        ' fails.
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strSQL As String
        strSQL = "DELETE FROM seltaren_gruppi_esami  WHERE rowguid = '{" & Me.rowguid.ToString & "}'"

        Me.rc = DB.ExecCommand(strSQL)
        If Me.rc <> "OK" Then Return Me.rc

        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName) & "," & ValidateData.SQLGuid(Me.rowguid) & "," & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & ValidateData.SQLString(Me.aggiornamento_medico) & "," & ValidateData.SQLString(tipo_canc) & ")"

        Me.rc = DB.ExecCommand(strSQL)

        Return Me.rc
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_gruppi_esami WHERE rowguid = '{" & _rowguid.ToString & "}'"

        Me.rc = Me.Read(strSQL, DB)
        Return Me.rc
    End Function
    ''' <summary>
    ''' Uses only the first row of the result; no match sets rc to NF and leaves the fields
    ''' unchanged.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        Me.rc = DB.getView(Dw, strSQL, myTableName)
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
    ''' riga chooses the row and must be below Dw.Count, because only an empty view is checked;
    ''' rowguid is cast directly, and the other columns go through myDataView helpers.
    ''' </summary>
    Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            Me.rowguid = CType(Dw.Item(riga).Item("rowguid"), Guid)
            Me.nome = Dw.getStringValue(riga, "nome")
            Me.nota = Dw.getStringValue(riga, "nota")
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            ' ultima_sincronizzazione is only read here; UpdateNet sets that column from the
            ' clock, not from this field.
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            Me.rc = "OK"
        Else
            Me.rc = "NF"
        End If
        Return Me.rc
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy; every field is a value or a string, so assigning to
    ''' the clone's fields leaves the original unchanged.
    ''' </summary>
    Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Adapter for INetRecord.InsertNet that forwards to InsertNet.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB)
    End Function

    ''' <summary>
    ''' INetRecord's one-argument UpdateNet runs the statement instead of returning it, and it does
    ''' not stamp the update fields.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, False)
    End Function


#Region "Proprieta'"
    Private _rowguid As Guid
    Private _nome As String
    Private _nota As String
    Private _inserimento_data As DateTime
    Private _inserimento_medico As String
    Private _aggiornamento_data As DateTime
    Private _aggiornamento_medico As String
    Private _ultima_sincronizzazione As DateTime

    Private _myTableName As String = TableName
    Private _rc As String


    Property rowguid() As Guid Implements INetRecord.rowguid
        Get
            Return Me._rowguid
        End Get
        Set(ByVal Value As Guid)
            Me._rowguid = Value
        End Set
    End Property

    Property nome() As String
        Get
            Return Me._nome
        End Get
        Set(ByVal Value As String)
            Me._nome = Value
        End Set
    End Property

    Property nota() As String
        Get
            Return Me._nota
        End Get
        Set(ByVal Value As String)
            Me._nota = Value
        End Set
    End Property

    Property inserimento_data() As DateTime Implements INetRecord.inserimento_data
        Get
            Return Me._inserimento_data
        End Get
        Set(ByVal Value As DateTime)
            Me._inserimento_data = Value
        End Set
    End Property

    Property inserimento_medico() As String Implements INetRecord.inserimento_medico
        Get
            Return Me._inserimento_medico
        End Get
        Set(ByVal Value As String)
            Me._inserimento_medico = Value
        End Set
    End Property

    Property aggiornamento_data() As DateTime Implements INetRecord.aggiornamento_data
        Get
            Return Me._aggiornamento_data
        End Get
        Set(ByVal Value As DateTime)
            Me._aggiornamento_data = Value
        End Set
    End Property

    Property aggiornamento_medico() As String Implements INetRecord.aggiornamento_medico
        Get
            Return Me._aggiornamento_medico
        End Get
        Set(ByVal Value As String)
            Me._aggiornamento_medico = Value
        End Set
    End Property

    Property ultima_sincronizzazione() As DateTime Implements INetRecord.ultima_sincronizzazione
        Get
            Return Me._ultima_sincronizzazione
        End Get
        Set(ByVal Value As DateTime)
            Me._ultima_sincronizzazione = Value
        End Set
    End Property


    ''' <summary>
    ''' Status of the last call: OK, NF, or the code returned by the SQL helper.
    ''' </summary>
    Public Property rc() As String Implements INetRecord.rc
        Get
            Return Me._rc
        End Get
        Set(ByVal Value As String)
            Me._rc = Value
        End Set
    End Property

#End Region


End Class

' Maps one row of seltaren_geriatrica to an object and writes it back with SQL text built through
' ValidateData helpers; each call returns its status and also keeps it in rc. A new row goes in
' two steps: Insert checks numero against the same year, inserts a row holding only rowguid and
' the insertion fields, then Update and UpdateNet fill every other column with an UPDATE keyed on
' rowguid. Reads go through Read and Load_Record, which decode the two document fields on a
' network archive, while UpdateNet encodes them only while it builds its statement and decodes
' them again afterwards.
Imports System.Xml.Serialization
''' <summary>
''' Record of the seltaren_geriatrica table. On a network archive the two document fields are stored
''' encoded in the database, but this object holds them as plain text between calls.
''' </summary>
Public Class Record_Geriatrica
    Inherits SerializableData
    Implements INetRecord

    ''' <summary>
    ''' Encodes and decodes documento_xml and documento_rtf; it is created in New, and the shallow
    ''' copy made by clone shares the same instance.
    ''' </summary>
    Private mySec As Security
    Public Const TableName As String = "seltaren_geriatrica"
    Private ReadOnly Property myTableName() As String Implements ELBERIA.INetRecord.TableName
        Get
            Return TableName
        End Get
    End Property

    ''' <summary>
    ''' Replaces both document fields with their encoded form in place; UpdateNet calls it only when
    ''' DB.Archivio_Rete is not empty, and each of its branches then calls decode.
    ''' </summary>
    Sub code() Implements INetRecord.code
        Me.documento_xml = mySec.code(Me.documento_xml)
        Me.documento_rtf = mySec.code(Me.documento_rtf)
    End Sub

    ''' <summary>
    ''' Reverses code in place; Load_Record calls it after reading a network row, and UpdateNet
    ''' calls it after building its statement.
    ''' </summary>
    Sub decode() Implements INetRecord.decode
        Me.documento_xml = mySec.decode(Me.documento_xml)
        Me.documento_rtf = mySec.decode(Me.documento_rtf)
    End Sub


    Public Sub New()

        mySec = New Security()
        ' inizializza record vuoto con valori di default
        Me.rowguid = Guid.NewGuid
        ' codice stays Guid.Empty until a caller sets it or Load_Record reads a non-null column.
        Me.codice = Guid.Empty
        Me.documento_xml = ""
        Me.documento_rtf = ""
        Me.data = Today
        Me.numero = ""
        Me.elenco = 0
        Me.stato = ""
        Me.codice_referto = ""
        Me.inserimento_medico = ""
        Me.aggiornamento_medico = ""
        Me.inserimento_data = Now
        Me.aggiornamento_data = Now
        ' This placeholder stays until Load_Record reads the column; UpdateNet never writes the
        ' column from this field.
        Me.ultima_sincronizzazione = CDate("01/01/1800")
        ' rc starts as NF, the same code Read gives when no row matches.
        Me.rc = "NF"
    End Sub

    ''' <summary>
    ''' Returns -1 if the query fails, 1 when the table is empty, otherwise the highest numero
    ''' plus one, so a top value of 41 gives 42. The query does not filter by year.
    ''' </summary>
    Public Function NuovoNumero(ByRef DB As SQL) As Long
        Dim Dw As myDataView = Nothing
        Dim strSQL As String
        ' Reads every row of the table; the loop below still scans them all, so the result does
        ' not depend on how ORDER BY sorts numero, which UpdateNet writes as a string.
        strSQL = "SELECT * FROM seltaren_geriatrica ORDER by numero desc"

        Me.rc = DB.getView(Dw, strSQL, myTableName)
        If Me.rc <> "OK" Then
            Return -1
        Else
            If Dw.Count > 0 Then
                Dim N As Long
                ' Starts from the first row and keeps the largest integer value; for rows 9, 12
                ' and 3 the loop keeps 12 and the function returns 13.
                N = Dw.getIntegerValue(0, "numero")
                For i As Integer = 1 To Dw.Count - 1
                    If Dw.getIntegerValue(i, "numero") > N Then N = Dw.getIntegerValue(i, "numero")
                Next
                N = N + 1
                Dw.Dispose()
                Return N
            Else
                Dw.Dispose()
                Return 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns DK when another row already has this numero in the same calendar year of data, OK
    ''' otherwise, or the getView code when the query fails. Only the first matching row is
    ''' compared, and a match on this record's own rowguid is not a duplicate, so a record that is
    ''' already stored does not block itself. For example, numero 12 conflicts with another row
    ''' numbered 12 in the same year, but not with one from the previous year.
    ''' </summary>
    Private Function IsDuplicated(ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_geriatrica WHERE numero = " & ValidateData.SQLString(Me.numero) & " AND YEAR(data) = " & Year(Me.data)
        Me.rc = DB.getView(Dw, strSQL, myTableName)
        If Me.rc <> "OK" Then
            Return Me.rc
        Else
            If Dw.Count > 0 Then
                If Not (Dw.getGuidValue(0, "rowguid").Equals(Me.rowguid)) Then
                    Dw.Dispose()
                    Me.rc = "DK"
                    Return Me.rc
                End If
            End If
            Dw.Dispose()
            Me.rc = "OK"
            Return Me.rc
        End If
    End Function

    Public Function Insert(ByRef DB As SQL) As String
        ' The current user becomes inserimento_medico only when none is set, so a value supplied
        ' by the caller is kept.
        If Me.inserimento_medico = "" Then
            Me.inserimento_medico = DB.CodiceFiscaleUtente
        End If

        ' The duplicate check runs before anything is written, so a DK result leaves the table
        ' unchanged.
        Me.rc = Me.IsDuplicated(DB)
        If Me.rc <> "OK" Then Return Me.rc
        Dim strSQL As String
        ' Only the key and the insertion fields go in here; Update sets the other columns, and if
        ' that step fails the row keeps just these three columns filled.
        strSQL = "INSERT seltaren_geriatrica (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico) & ")"

        Me.rc = DB.ExecCommand(strSQL)
        If Me.rc <> "OK" Then Return Me.rc

        Me.rc = Me.Update(DB)

        Return Me.rc
    End Function
    ''' <summary>
    ''' Takes the same two steps as Insert, but it does not fill inserimento_medico and does not
    ''' stamp aggiornamento_data or aggiornamento_medico, so the values the object already holds are
    ''' written as they are.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Me.rc = Me.IsDuplicated(DB)
        If Me.rc <> "OK" Then Return Me.rc
        Dim strSQL As String
        strSQL = "INSERT seltaren_geriatrica (rowguid,inserimento_data,inserimento_medico) VALUES('{" & Me.rowguid.ToString & "}'," & ValidateData.SQLDateTime(Me.inserimento_data) & "," & ValidateData.SQLString(Me.inserimento_medico) & ")"

        Me.rc = DB.ExecCommand(strSQL)
        If Me.rc <> "OK" Then Return Me.rc

        Me.rc = Me.UpdateNet(DB, False)

        Return Me.rc
    End Function
    ''' <summary>
    ''' Stamps the current time and user as the last update, then lets UpdateNet write every column;
    ''' no duplicate check runs on this path.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal allow_duplicates As Boolean = False) As String

        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        Me.rc = Me.UpdateNet(DB, , allow_duplicates)

        Return Me.rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False, Optional ByVal allow_duplicates As Boolean = False) As String
        ' On a network archive the statement also sets ultima_sincronizzazione to the current
        ' time; on a local archive sync stays empty and that column is left untouched.
        Dim sync As String = ""
        If DB.Archivio_Rete <> "" Then
            ' Encoding must happen before strSQL is built, so that the statement carries the
            ' stored form of both documents.
            Me.code()
            sync = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If


        Dim strSQL As String
        ' Every column is rewritten, the insertion fields included, and token_postazione is
        ' cleared on each update.
        strSQL = "UPDATE seltaren_geriatrica set codice = " & ValidateData.SQLGuid(Me.codice) & ",documento_rtf = " & ValidateData.SQLString(Me.documento_rtf) & ",documento_xml = " & ValidateData.SQLString(Me.documento_xml) & ",data = " & ValidateData.SQLDateTime(Me.data) & ",numero = " & ValidateData.SQLString(Me.numero) & ",elenco = " & ValidateData.SQLInteger(Me.elenco) & ",stato = " & ValidateData.SQLString(Me.stato) & ",codice_referto = " & ValidateData.SQLString(Me.codice_referto) & ",inserimento_data = " & ValidateData.SQLDateTime(Me.inserimento_data) & ",inserimento_medico = " & ValidateData.SQLString(Me.inserimento_medico) & ",aggiornamento_data = " & ValidateData.SQLDateTime(Me.aggiornamento_data) & ",aggiornamento_medico = " & ValidateData.SQLString(Me.aggiornamento_medico) & ",token_postazione = ''" & sync & " WHERE rowguid = '{" & Me.rowguid.ToString & "}'"

        ' With return_script the statement is returned with a trailing semicolon instead of being
        ' run, and rc keeps its previous value.
        If return_script Then
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If
            Return strSQL & ";"
        Else
            Me.rc = DB.ExecCommand(strSQL)

            ' decode restores the plain text that was encoded above; without it the object would
            ' hold encoded documents for the next call.
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If

            Return Me.rc
        End If

    End Function
    ''' <summary>
    ''' The row is removed first. The seltaren_cancellazioni entry is written only when the delete
    ''' returns "OK". It records this time, the current user and tipo_canc, which is "AUT" when not
    ''' given.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        ' These fields are overwritten before the delete runs, so they change even when the delete
        ' fails.
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strSQL As String
        strSQL = "DELETE FROM seltaren_geriatrica  WHERE rowguid = '{" & Me.rowguid.ToString & "}'"

        Me.rc = DB.ExecCommand(strSQL)
        If Me.rc <> "OK" Then Return Me.rc

        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName) & "," & ValidateData.SQLGuid(Me.rowguid) & "," & ValidateData.SQLDateTime(Me.aggiornamento_data) & "," & ValidateData.SQLString(Me.aggiornamento_medico) & "," & ValidateData.SQLString(tipo_canc) & ")"

        Me.rc = DB.ExecCommand(strSQL)

        Return Me.rc
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_geriatrica WHERE rowguid = '{" & _rowguid.ToString & "}'"

        Me.rc = Me.Read(strSQL, DB)
        Return Me.rc
    End Function
    ''' <summary>
    ''' Loads only the first row the query returns; an empty result sets rc to NF and leaves the
    ''' fields as they were.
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
            Dw.Dispose()
            Return Me.rc
        End If
    End Function

    ''' <summary>
    ''' riga picks the row to copy and must be below Dw.Count, because only an empty view is
    ''' checked. rowguid and codice are cast directly, and the other columns are read through
    ''' myDataView helpers.
    ''' </summary>
    Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            Me.rowguid = CType(Dw.Item(riga).Item("rowguid"), Guid)
            ' A null codice keeps the value already held, which is Guid.Empty on a new object.
            If Not IsDBNull(Dw.Item(riga).Item("codice")) Then
                Me.codice = CType(Dw.Item(riga).Item("codice"), Guid)
            End If
            Me.documento_rtf = Dw.getStringValue(riga, "documento_rtf")
            Me.documento_xml = Dw.getStringValue(riga, "documento_xml")
            Me.data = Dw.getDateTimeValue(riga, "data")
            Me.numero = Dw.getStringValue(riga, "numero")
            Me.elenco = Dw.getIntegerValue(riga, "elenco")
            Me.stato = Dw.getStringValue(riga, "stato")
            Me.codice_referto = Dw.getStringValue(riga, "codice_referto")
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' Stored documents are encoded on a network archive, so they are decoded here and
            ' callers get plain text.
            If DB.Archivio_Rete <> "" Then
                Me.decode()
            End If
            Me.rc = "OK"
        Else
            Me.rc = "NF"
        End If
        Return Me.rc
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy: strings and dates are copied as field values, and the
    ''' Security instance is shared.
    ''' </summary>
    Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Adapter for INetRecord.InsertNet that forwards to InsertNet with no extra steps.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.InsertNet(DB)
    End Function

    ''' <summary>
    ''' INetRecord's one-argument UpdateNet runs the statement instead of returning it, and it does
    ''' not stamp the update fields.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return Me.UpdateNet(DB, , False)
    End Function


#Region "Proprieta'"
    Private _rowguid As Guid
    Private _codice As Guid
    Private _data As DateTime
    Private _numero As String
    Private _documento_xml As String
    Private _documento_rtf As String
    Private _inserimento_data As DateTime
    Private _inserimento_medico As String
    Private _aggiornamento_data As DateTime
    Private _aggiornamento_medico As String
    Private _elenco As Integer
    Private _stato As String
    Private _ultima_sincronizzazione As DateTime
    Private _codice_referto As String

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

    Property codice() As Guid
        Get
            Return Me._codice
        End Get
        Set(ByVal Value As Guid)
            Me._codice = Value
        End Set
    End Property

    Property data() As DateTime
        Get
            Return Me._data
        End Get
        Set(ByVal Value As DateTime)
            Me._data = Value
        End Set
    End Property

    Property numero() As String
        Get
            Return Me._numero
        End Get
        Set(ByVal Value As String)
            Me._numero = Value
        End Set
    End Property

    Property documento_xml() As String
        Get
            Return Me._documento_xml
        End Get
        Set(ByVal Value As String)
            Me._documento_xml = Value
        End Set
    End Property

    Property documento_rtf() As String
        Get
            Return Me._documento_rtf
        End Get
        Set(ByVal Value As String)
            Me._documento_rtf = Value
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

    Property elenco() As Integer
        Get
            Return Me._elenco
        End Get
        Set(ByVal Value As Integer)
            Me._elenco = Value
        End Set
    End Property

    Property stato() As String
        Get
            Return Me._stato
        End Get
        Set(ByVal Value As String)
            Me._stato = Value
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

    Property codice_referto() As String
        Get
            Return Me._codice_referto
        End Get
        Set(ByVal Value As String)
            Me._codice_referto = Value
        End Set
    End Property

    ''' <summary>
    ''' rc holds the status of the last call, such as OK, NF or DK; XmlIgnore leaves it out of XML
    ''' serialization.
    ''' </summary>
    <XmlIgnore()> _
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

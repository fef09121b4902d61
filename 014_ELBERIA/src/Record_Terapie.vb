' Maps one row of seltaren_terapie, a dated and typed XML document, to properties and writes it
' back as SQL text. Insert and InsertNet add a row holding only rowguid and the insert stamp, then
' hand off to Update or UpdateNet for the remaining columns. When DB.Archivio_Rete is not empty,
' UpdateNet encodes documento_xml with code() just before it builds the statement and decodes it
' afterwards, and Load_Record decodes after reading. No method in this class writes log lines.
Imports ELBERIA.ValidateData
''' <summary>
''' One therapy document in seltaren_terapie. When a network archive is configured, documento_xml is
''' stored encrypted but held decrypted in memory.
''' </summary>
Public Class Record_Terapie
    Inherits SerializableData
    Implements INetRecord

    Public Const TableName As String = "seltaren_terapie"

    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property codice As Guid
    Public Property data As Date
    Public Property tipo As String
    Public Property documento_xml As String
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione

    ''' <summary>
    ''' A single Security instance used by code and decode; clones share it.
    ''' </summary>
    Private mySec As New ELBERIA.Security
    Private ReadOnly Property TableName_() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    Private _myTableName As String = TableName
    <Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc

    'questa routine criptera il campi da rendere non direttamente leggibili
    Public Sub code() Implements INetRecord.code
        ' The property is overwritten in place, so every call to code must be matched by a later
        ' decode before the value is used in memory again.
        documento_xml = mySec.code(documento_xml)

    End Sub

    'questa routine decripterà i campi criptati
    Public Sub decode() Implements INetRecord.decode
        documento_xml = mySec.decode(documento_xml)

    End Sub

    ''' <summary>
    ''' data starts as today, codice as Guid.Empty and documento_xml as empty. rc stays "NF" until
    ''' an operation sets it.
    ''' </summary>
    Public Sub New() 'inizializzazioni
        rowguid = Guid.NewGuid
        codice = Guid.Empty
        data = Today
        documento_xml = ""
        tipo = ""

        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800" ' Now se locale
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Uses the same two-step insert as InsertNet, but fills an empty inserimento_medico from the
    ''' database user and goes through Update, which stamps now and the current user. An INSERT that
    ''' fails returns its text at once, with no UPDATE.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String

        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente

        Dim strsql As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico)" &
                               " VALUES(" &
                               "'{" & rowguid.ToString & "}'" & "," &
                               SQLDateTime(inserimento_data) & "," &
                               SQLString(inserimento_medico) & ")"


        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Update(DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' The stamps are written unchanged, and inserimento_medico may be empty.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String

        Dim strsql As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico)" &
                               " VALUES(" &
                               "'{" & rowguid.ToString & "}'" & "," &
                               SQLDateTime(inserimento_data) & "," &
                               SQLString(inserimento_medico) & ")"


        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        Else
            rc = UpdateNet(DB, False)
            Return rc
        End If
    End Function

    Public Function Update(ByRef DB As SQL) As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB, False)
        Return rc

    End Function

    ''' <summary>
    ''' Order matters here. code() runs before the statement is built, so the encoded text goes into
    ''' documento_xml. decode() runs after it on both paths, the script path included, so the object
    ''' is left decoded whatever ExecCommand returns. Without a network archive, documento_xml is
    ''' written as it is and ultima_sincronizzazione is not changed.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False) As String

        Dim arc As String = ""
        If DB.Archivio_Rete <> "" Then
            code()
            arc = ",ultima_sincronizzazione = " + SQLDateTime(Now)
        End If

        Dim strsql As String = "UPDATE " & TableName & " set " &
                               "codice = " + SQLGuid(codice) + "," +
                               "data = " + SQLDateTime(data) + "," +
                               "tipo = " + SQLString(tipo) + "," +
                               "documento_xml = " + SQLString(documento_xml) + "," +
                               "inserimento_data = " & SQLDateTime(inserimento_data) + "," +
                               "inserimento_medico = " & SQLString(inserimento_medico) + "," +
                               "aggiornamento_data = " & SQLDateTime(aggiornamento_data) + "," +
                               "aggiornamento_medico = " & SQLString(aggiornamento_medico) + "," +
                               "token_postazione = ''" + arc +
                               " WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strsql + ";"
        Else
            rc = DB.ExecCommand(strsql)
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            Return rc
        End If
    End Function

    ''' <summary>
    ''' The deletion is registered in seltaren_cancellazioni only after the DELETE succeeded. No log line
    ''' is written here.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strsql As String = "DELETE FROM " + TableName + "  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        Else
            strsql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" &
                          " VALUES(" &
                           SQLString(Me.TableName) + "," &
                           SQLGuid(Me.rowguid) + "," &
                           SQLDateTime(Me.aggiornamento_data) + "," &
                           SQLString(Me.aggiornamento_medico) + "," &
                           SQLString(tipo_canc) + ")"
            rc = DB.ExecCommand(strsql)
            Return rc
        End If
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid

        Dim strsql As String = "SELECT * FROM " + Me.TableName + " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strsql, DB)
        Return rc


    End Function
    ''' <summary>
    ''' Unlike the other record, this is public, so a caller may pass any SELECT. Only its first row
    ''' is loaded, and the result must include rowguid and codice, which are read directly.
    ''' </summary>
    Public Function Read(ByVal strSQL As String, ByRef DB As SQL) As String

        Dim Dw As myDataView = Nothing

        rc = DB.getView(Dw, strSQL, Me.TableName)
        If rc <> "OK" Then
            ' messaggio enrore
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
    ''' codice keeps its earlier value when the column is NULL. documento_xml is decoded after
    ''' loading only under a network archive, which matches the encoding done in UpdateNet.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = Dw(riga).Item("rowguid")

            If Not IsDBNull(Dw(riga).Item("codice")) Then
                codice = Dw(riga).Item("codice")
            End If

            data = Dw.getDateTimeValue(riga, "data")
            tipo = Dw.getStringValue(riga, "tipo")
            documento_xml = Dw.getStringValue(riga, "documento_xml")


            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Shallow copy that shares mySec and holds documento_xml in whatever state the original has.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone

        Return Me.MemberwiseClone

    End Function

    ''' <summary>
    ''' Reached through INetRecord.InsertNet. It calls InsertNet, so the held stamps are written
    ''' unchanged.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function

    ''' <summary>
    ''' Passes return_script as False, so the statement is always run.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function

End Class

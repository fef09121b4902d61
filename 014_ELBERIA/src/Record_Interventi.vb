''' <summary>
''' One surgical-procedure entry of the seltaren_interventi table; every method also stores its result
''' code in rc.
''' </summary>
Public Class Record_Interventi
    Inherits SerializableData
    Implements INetRecord
    
    Public Const TableName As String = "seltaren_interventi"
    Private _myTableName As String = TableName

    Private Property mySec As New Security


    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property codice As System.Guid
    Public Property data As Date 
    Public Property intervento As String 
    Public Property codice_drg As String 
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    
    ''' <summary>
    ''' Reversibly transforms the two free-text fields in place through mySec. UpdateNet calls it
    ''' before building its SQL whenever DB.Archivio_Rete is non-empty, and always calls decode
    ''' afterwards, so the in-memory values end up readable again.
    ''' </summary>
    Public Overloads Sub code() Implements INetRecord.code
     intervento = mySec.code(intervento, False)
     codice_drg = mySec.code(codice_drg, False)
    End Sub
    Public Overloads Sub decode() Implements INetRecord.decode
     intervento = mySec.decode(intervento, False)
     codice_drg = mySec.decode(codice_drg, False)
    End Sub

    Private ReadOnly Property TableName1() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property

    ''' <summary>
    ''' Excluded from XML serialization, so a serialized record never carries the status of its last
    ''' operation.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' A new record gets a fresh rowguid, an empty codice, and the 1800 date as "never
    ''' synchronized". rc is "NF" until a read or write replaces it.
    ''' </summary>
    Public Sub New()
        rowguid = System.Guid.NewGuid
        codice = System.Guid.Empty 
        data = Today
        intervento = ""
        codice_drg = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ' Both day and month are 01, so the parsed date is the same whichever day/month order the
        ' current culture uses.
        ultima_sincronizzazione = CDate("01/01/1800")
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Insertion takes two steps. First a row is written holding only the key and creation stamps.
    ''' Then Update writes every other column. If the first statement does not return "OK", its code
    ''' is returned and Update is skipped.
    ''' </summary>
    Public Overloads Function Insert(ByRef DB As SQL) As String
        ' The creator is filled from the current user only when no creator was already set.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL = "INSERT seltaren_interventi (rowguid,inserimento_data,inserimento_medico) " & _
                     "VALUES('{" & rowguid.ToString & "}'," & _
                     ValidateData.SQLDateTime(inserimento_data) & "," & _
                     ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        rc = Me.Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Same two-step insert, but it calls UpdateNet directly. The creation and modification stamps
    ''' are therefore stored exactly as they are on the object, with no current-user or current-time
    ''' substitution.
    ''' </summary>
    Public Overloads Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL = "INSERT seltaren_interventi (rowguid,inserimento_data,inserimento_medico) " & _
                     "VALUES('{" & rowguid.ToString & "}'," & _
                     ValidateData.SQLDateTime(inserimento_data) & "," & _
                     ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        rc = Me.UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Overwrites the modification stamps with the current time and user, then delegates to
    ''' UpdateNet.
    ''' </summary>
    Public Overloads Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = Me.UpdateNet(DB, False)
        Return rc
    End Function
    
    ''' <summary>
    ''' Rewrites every column of the row matched by rowguid and always clears token_postazione. When
    ''' Archivio_Rete is set, it also codes the text fields and stamps ultima_sincronizzazione with
    ''' the current time. With return_script it returns the statement plus ";" without executing it.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False) As String
        Dim strExtra As String = ""
        If DB.Archivio_Rete <> "" Then
            code()
            strExtra = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim strSQL = "UPDATE seltaren_interventi " & _
                     "set codice = " & ValidateData.SQLGuid(codice) & "," & _
                     "data = " & ValidateData.SQLDateTime(data) & "," & _
                     "intervento = " & ValidateData.SQLString(intervento, 0, True) & "," & _
                     "codice_drg = " & ValidateData.SQLString(codice_drg, 0, True) & "," & _
                     "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," & _
                     "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," & _
                     "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                     "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                     "token_postazione = ''" & strExtra & _
                     " WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script Then
            ' The fields are decoded on both paths, even when nothing is executed, so a caller
            ' collecting scripts still holds readable values.
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        Else
            rc = DB.ExecCommand(strSQL)
            If DB.Archivio_Rete <> "" Then decode()
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Returns "OK" with the fields loaded, "NF" when no row matches, or the error code from
    ''' getView.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL = "SELECT * FROM seltaren_interventi WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    
    ''' <summary>
    ''' The deletion is logged in seltaren_cancellazioni only after the row delete returns "OK". The
    ''' deletion time and user are the modification stamps set here.
    ''' </summary>
    Public Overloads Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        ' The stamps are set before the delete so the log row below reuses them. They remain
        ' changed on the object even if the delete fails.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL = "DELETE FROM seltaren_interventi  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " & _
                        "VALUES(" & ValidateData.SQLString(TableName, 0, True) & "," & _
                           ValidateData.SQLGuid(rowguid) & "," & _
                           ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                           ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                           ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function
    
    ''' <summary>
    ''' Only the first row of the result is loaded. A getView failure is returned unchanged, and an
    ''' empty result gives "NF".
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' riga selects which row of the view to load. When codice is NULL in the database, the
    ''' property keeps its previous value, which is Guid.Empty on a freshly constructed record.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = CType(Dw(riga).Item("rowguid"), System.Guid)
            If Not IsDBNull(Dw(riga).Item("codice")) Then
                codice = CType(Dw(riga).Item("codice"), System.Guid)
            End If
            data = Dw.getDateTimeValue(riga, "data")
            intervento = Dw.getStringValue(riga, "intervento", True)
            codice_drg = Dw.getStringValue(riga, "codice_drg", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' Text fields arrive coded when Archivio_Rete is set, mirroring the coding done in
            ' UpdateNet, so they are decoded here.
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone and the original share the same mySec
    ''' instance.
    ''' </summary>
    Public Function clone() Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Adapter that maps the interface's InsertNet onto the class's own overload.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As ELBERIA.SQL) As String Implements ELBERIA.INetRecord.InsertNet
        Return (Me.InsertNet(DB))
    End Function


    ''' <summary>
    ''' Satisfies the interface's single-argument UpdateNet; it always executes the statement
    ''' instead of returning a script.
    ''' </summary>
    Public Overloads Function UpdateNet(ByRef DB As ELBERIA.SQL) As String Implements ELBERIA.INetRecord.UpdateNet
        Return (Me.UpdateNet(DB, False))
    End Function

End Class

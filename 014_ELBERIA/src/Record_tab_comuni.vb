''' <summary>
''' Maps one tab_comuni row (name, province, postal code, ISTAT and ministerial codes, region,
''' suppression flag, audit fields) to public fields and reads and writes it through the SQL object
''' given to each call. Insert fills in the inserting user, checks the ministerial code's length and
''' uniqueness, adds a key-only row, then calls Update. Update stamps the modification fields and
''' UpdateNet writes all columns. The key is always written inside braces. search tries three sets
''' of criteria in turn and loads a record only on a single match. regione3 derives a
''' three-character region code from regione and provincia.
''' </summary>
Public Class Record_tab_comuni
    Inherits SerializableData
    Public rowguid As Guid
    Public nome As String
    Public provincia As String
    Public cap As String
    Public codice As String
    Public istat As String
    Public soppresso As String
    Public capoluogo As String
    Public regione As String
    Public aggiornamento_data As Date
    Public aggiornamento_medico As String
    Public inserimento_data As Date
    Public inserimento_medico As String

    ''' <summary>
    ''' Status of the last call ("OK", "NF", "MULTI" or error text), kept out of XML serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public rc As String

    Public Sub New()
        rowguid = Guid.NewGuid()
        nome = ""
        provincia = ""
        cap = ""
        codice = ""
        istat = ""
        soppresso = ""
        capoluogo = ""
        regione = ""
        aggiornamento_medico = ""
        ' Both timestamps start at construction time, so a record saved without setting them
        ' carries the moment it was created.
        aggiornamento_data = Now
        inserimento_medico = ""
        inserimento_data = Now
        rc = "NF"
    End Sub

    Public Function Insert(ByVal DB As SQL) As String
        ' A missing inserting user is taken from DB.CodiceFiscaleUtente before anything is
        ' written.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        ' Only trimmed lengths from 1 to 3 are rejected. For example, "AB1" returns the message,
        ' an empty code skips the check, and any code of 4 or more characters passes, since there
        ' is no upper limit.
        If Len(codice.Trim) > 0 And Len(codice.Trim) < 4 Then
            Return "Il codice ministeriale deve essere di 4 caratteri."
        End If
        Dim Dw As DataView = Nothing
        Dim strSQL As String
        ' The uniqueness check runs only for a non-empty code. Any existing row with the same
        ' codice aborts the insert with the duplicate-key message.
        If Len(codice.Trim) > 0 Then
            strSQL = "SELECT * FROM tab_comuni WHERE codice = " & ValidateData.SQLString(codice)
            rc = DB.getViewLocal(strSQL, "tab_comuni", Dw)
            If rc <> "OK" Then
                Return rc
            End If
            If Dw.Count > 0 Then
                Dw.Dispose()
                rc = "Chiave duplicata: il codice ministeriale é già esistente."
                Return rc
            End If
            Dw.Dispose()
        End If
        ' The Guid is wrapped in braces here and in every other statement of this class, so all
        ' lookups use the same text form.
        strSQL = "INSERT tab_comuni (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        ' Update stamps the modification fields and writes the rest. If it fails, the key-only row
        ' stays in place.
        rc = Update(DB)
        Return rc
    End Function
    ''' <summary>
    ''' Skips the user fill-in, the code checks and the modification stamp, writing the fields
    ''' exactly as they are.
    ''' </summary>
    Public Function InsertNet(ByVal DB As SQL) As String
        Dim sql As String
        sql = "INSERT tab_comuni (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(sql)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Sets aggiornamento_data to now and aggiornamento_medico to the current user before writing,
    ''' so any values the caller gave them are replaced.
    ''' </summary>
    Public Function Update(ByVal DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB)
        Return rc
    End Function
    Public Function UpdateNet(ByVal DB As SQL) As String
        Dim sql As String
        sql = "UPDATE tab_comuni set nome = " & ValidateData.SQLString(nome) & _
        ",codice = " & ValidateData.SQLString(codice) & _
        ",provincia = " & ValidateData.SQLString(provincia) & _
        ",cap = " & ValidateData.SQLString(cap) & _
        ",istat = " & ValidateData.SQLString(istat) & _
        ",capoluogo = " & ValidateData.SQLString(capoluogo) & _
        ",regione = " & ValidateData.SQLString(regione) & _
        ",soppresso = " & ValidateData.SQLString(soppresso) & _
        ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
        ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) & _
        " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(sql)
        Return rc
    End Function

    ''' <summary>
    ''' Stamps the modification fields first, because those same values become the time and user of
    ''' the deletion log row. The log is written only if the DELETE returns "OK".
    ''' </summary>
    Public Function [Delete](ByVal DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim sql As String
        sql = "DELETE FROM tab_comuni " & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(sql)
        If rc <> "OK" Then
            Return rc
        End If

        sql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico) VALUES(" & ValidateData.SQLString("tab_comuni") & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico) & ")"
        ' The caller receives the log insert's status, not the DELETE's.
        rc = DB.execCommand_SQL(sql)

        Return rc
    End Function


    Public Function ReadByGuid(ByVal _rowguid As Guid, ByVal DB As SQL) As String
        Dim strSQL As String
        strSQL = "SELECT * FROM tab_comuni WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    Private Function Read(ByVal strSQL As String, ByVal DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_comuni", Dw)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Criteria are tried in order: ISTAT code, then ministerial code, then name/postal
    ''' code/province. An exactly-one-row result loads that row and returns "OK" at once. A
    ''' multi-row result sets "MULTI" and moves on to the next criterion.
    ''' </summary>
    Public Function search(ByRef DB As SQL, Optional ByVal codice_istat As String = "", Optional ByVal codice_catastale As String = "", Optional ByVal comune As String = "", Optional ByVal provincia As String = "", Optional ByVal cap As String = "", Optional ByVal solo_validi As Boolean = False) As String
        Dim Dw As New myDataView
        Dim strSQL As String

        If codice_istat <> "" Then
            strSQL = "SELECT * FROM tab_comuni WHERE istat = " & ValidateData.SQLString(codice_istat)
            If solo_validi = True Then
                strSQL = strSQL & " AND (soppresso = 'N' OR soppresso IS NULL)"
            End If
            ' This assignment replaces any earlier "MULTI". "MULTI" therefore survives only if the
            ' last criterion that ran also matched several rows; a later empty result leaves "OK",
            ' which becomes "NF" at the end.
            rc = DB.getViewLocal(strSQL, "tab_comuni", Dw)
            If rc = "OK" Then
                If Dw.Count = 1 Then
                    rc = Load_Record(Dw, 0)
                    Return rc
                ElseIf Dw.Count > 1 Then
                    rc = "MULTI"
                End If
            End If
        End If
        If codice_catastale <> "" Then
            strSQL = "SELECT * FROM tab_comuni WHERE codice = " & ValidateData.SQLString(codice_catastale)
            If solo_validi = True Then
                strSQL = strSQL & " AND (soppresso = 'N' OR soppresso IS NULL)"
            End If
            rc = DB.getViewLocal(strSQL, "tab_comuni", Dw)
            If rc = "OK" Then
                If Dw.Count = 1 Then
                    rc = Load_Record(Dw, 0)
                    Return rc
                ElseIf Dw.Count > 1 Then
                    rc = "MULTI"
                End If
            End If
        End If
        ' Province alone does not start this query; it only narrows a search by name or postal
        ' code.
        If comune <> "" Or cap <> "" Then
            Dim add As String = ""
            If comune <> "" Then add = " nome = " & ValidateData.SQLString(comune)
            If cap <> "" Then
                If add <> "" Then add = add & " AND"
                add = add & " cap = " & ValidateData.SQLString(cap)
            End If
            If provincia <> "" Then
                If add <> "" Then add = add & " AND"
                add = add & " provincia = " & ValidateData.SQLString(provincia)
            End If
            If solo_validi = True Then
                If add <> "" Then add = add & " AND"
                add = add & " (soppresso = 'N' OR soppresso IS NULL)"
            End If
            ' For comune "X" and cap "Y" the clause becomes " nome = … AND cap = …", with
            ' provincia and the validity filter appended the same way.
            strSQL = "SELECT * FROM tab_comuni WHERE" & add
            rc = DB.getViewLocal(strSQL, "tab_comuni", Dw)
            If rc = "OK" Then
                If Dw.Count = 1 Then
                    rc = Load_Record(Dw, 0)
                    Return rc
                ElseIf Dw.Count > 1 Then
                    rc = "MULTI"
                End If
            End If
        End If
        ' Any remaining status other than "MULTI", including a query error text, is reported as
        ' "NF".
        If rc <> "MULTI" Then rc = "NF"
        Return rc
    End Function

    ''' <summary>
    ''' Fills the fields from row index; only emptiness is checked, so index must be a row that
    ''' exists in the view.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, Optional ByVal index As Integer = 0) As String
        If Dw.Count > 0 Then
            rowguid = CType(Dw(index).Item("rowguid"), Guid)
            nome = Dw.getStringValue(index, "nome", True)
            codice = Dw.getStringValue(index, "codice", True)
            provincia = Dw.getStringValue(index, "provincia", True)
            cap = Dw.getStringValue(index, "cap", True)
            istat = Dw.getStringValue(index, "istat", True)
            capoluogo = Dw.getStringValue(index, "capoluogo", True)
            regione = Dw.getStringValue(index, "regione", True)
            soppresso = Dw.getStringValue(index, "soppresso", True)
            aggiornamento_data = Dw.getDateTimeValue(index, "aggiornamento_data")
            aggiornamento_medico = Dw.getStringValue(index, "aggiornamento_medico", True)
            inserimento_data = Dw.getDateTimeValue(index, "inserimento_data")
            inserimento_medico = Dw.getStringValue(index, "inserimento_medico", True)
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Empty regione gives "". regione "99" or "98", or provincia "EE" or "EX", gives "999".
    ''' Otherwise regione is right-padded with '0' to three characters.
    ''' </summary>
    Public ReadOnly Property regione3() As Object
        Get
            If Me.regione <> "" Then
                If Me.regione = "99" Or Me.regione = "98" Or Me.provincia = "EE" Or Me.provincia = "EX" Then
                    Return "999"
                Else
                    ' For example, "5" becomes "500" and "12" becomes "120"; a value already three
                    ' or more characters long is returned unchanged.
                    Return Me.regione.PadRight(3, "0"c)
                End If
            Else
                Return ""
            End If
        End Get
    End Property
End Class

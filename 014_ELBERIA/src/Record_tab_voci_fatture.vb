''' <summary>
''' Maps one row of tab_voci_fatture, keyed by rowguid, onto public fields. These hold a prestazione
''' with its tariffa, ritenuta and IVA settings and a rigo code and description. The row is read,
''' written and deleted with concatenated SQL. Insert rejects a blank or already present
''' prestazione, inserts a bare row, then calls Update, which stamps user and time and delegates the
''' column writes to UpdateNet. InsertNet goes straight to UpdateNet with no checks and no stamp.
''' Each method returns its status and also stores it in rc.
''' </summary>
Public Class Record_tab_voci_fatture
    Inherits SerializableData
    ''' <summary>
    ''' Fresh key per instance, replaced by Load_Record. Writes, deletes and reads find the row by
    ''' this value in braces.
    ''' </summary>
    Public rowguid As Guid = Guid.NewGuid
    Public prestazione As String = ""
    Public tariffa As Double = 0
    ''' <summary>
    ''' New records start with soggetta_ritenuta and soggetta_iva at "N" and quota_imponibile at
    ''' 100. These values are written unless the caller changes them.
    ''' </summary>
    Public soggetta_ritenuta As String = "N"
    Public soggetta_iva As String = "N"
    Public aliquota_ritenuta As Double = 0
    Public aliquota_iva As Double = 0
    Public quota_imponibile As Double = 100
    Public rigo_codice As String = ""
    Public rigo_descrizione As String = ""
    Public aggiornamento_data As DateTime = Now
    Public aggiornamento_medico As String = ""
    Public inserimento_data As DateTime = Now
    Public inserimento_medico As String = ""
    ''' <summary>
    ''' Status of the last call, left out of XML serialization and "NF" until something runs.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public rc As String = "NF"

    ''' <summary>
    ''' Fails before touching the table when prestazione is blank after trimming, or when any row
    ''' already has it.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String

        ' Only an empty inserimento_medico is replaced by DB.CodiceFiscaleUtente, so a value
        ' already set is kept.
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim strSQL As String
        Dim objDw As DataView = Nothing

        If Len(prestazione.Trim) > 0 Then
            ' Single quotes are doubled, so a value such as d'urto is searched as d''urto.
            strSQL = "SELECT * FROM tab_voci_fatture WHERE prestazione = '" & prestazione.Replace("'", "''") & "'"
            rc = DB.getViewLocal(strSQL, "tab_voci_fatture", objDw)
            If rc <> "OK" Then
                Return rc
            End If
            ' Any match is a duplicate, because a new rowguid cannot already be present. The view
            ' is disposed before returning.
            If objDw.Count > 0 Then
                objDw.Dispose()
                rc = "Chiave duplicata: la prestazione é già esistente."
                Return (rc)
            End If
            objDw.Dispose()
        Else
            rc = "La prestazione non può essere nulla."
            Return (rc)
        End If
        ' Creates a bare row, then Update writes every other column and sets
        ' aggiornamento_data and aggiornamento_medico with the current time and user. A failed
        ' Update leaves the bare row in place.
        strSQL = "INSERT tab_voci_fatture " & _
                 "(rowguid,inserimento_data,inserimento_medico) " & _
                 "VALUES('" & _
                 "{" & rowguid.ToString & "}" & "'," & _
                 ValidateData.SQLDateTime(inserimento_data) & "," & _
                 ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return (rc)
        Else
            rc = Update(DB)
            Return (rc)
        End If

    End Function
    ''' <summary>
    ''' No blank or duplicate check and no default for inserimento_medico. It continues with
    ''' UpdateNet, so aggiornamento_data and aggiornamento_medico go in exactly as held.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String

        Dim strSQL As String
        strSQL = "INSERT tab_voci_fatture " & _
                 "(rowguid,inserimento_data,inserimento_medico) " & _
                 "VALUES('" & _
                 "{" & rowguid.ToString & "}" & "'," & _
                 ValidateData.SQLDateTime(inserimento_data) & "," & _
                 ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return (rc)
        Else
            rc = UpdateNet(DB)
            Return (rc)
        End If

    End Function
    ''' <summary>
    ''' Unlike Insert, no blank or duplicate check runs here, so a changed prestazione is written as
    ''' given. Only the update stamp is refreshed before UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB)
        Return rc

    End Function
    ''' <summary>
    ''' Writes every editable column plus the update stamp for the row with this key. tariffa and
    ''' the three percentages-or-amounts pass through SQLDouble, the flags through SQLString. The
    ''' inserimento columns keep what the first insert wrote.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String

        Dim strSQL As String
        strSQL = "UPDATE tab_voci_fatture" & _
                " set prestazione = " & ValidateData.SQLString(prestazione) & _
                ",tariffa = " & ValidateData.SQLDouble(tariffa) & _
                ",soggetta_ritenuta = " & ValidateData.SQLString(soggetta_ritenuta) & _
                ",soggetta_iva = " & ValidateData.SQLString(soggetta_iva) & _
                ",aliquota_ritenuta = " & ValidateData.SQLDouble(aliquota_ritenuta) & _
                ",aliquota_iva = " & ValidateData.SQLDouble(aliquota_iva) & _
                ",quota_imponibile = " & ValidateData.SQLDouble(quota_imponibile) & _
                ",rigo_codice = " & ValidateData.SQLString(rigo_codice) & _
                ",rigo_descrizione = " & ValidateData.SQLString(rigo_descrizione) & _
                ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
                ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) & _
                " WHERE rowguid = '" & "{" & rowguid.ToString & "}'"

        rc = DB.execCommand_SQL(strSQL)

        Return rc
    End Function
    ''' <summary>
    ''' Stamps user and time, deletes by rowguid, and only when that succeeds logs table name, key,
    ''' time and user in seltaren_cancellazioni. A failed log insert is returned after the row is
    ''' already gone.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String
        strSQL = "DELETE FROM tab_voci_fatture " & _
            " WHERE rowguid = '" & "{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            strSQL = "INSERT seltaren_cancellazioni" & _
               " (tabella,rowguid_cancellato,inserimento_data,inserimento_medico)" & _
               " VALUES(" & ValidateData.SQLString("tab_voci_fatture") & "," & _
               ValidateData.SQLGuid(rowguid) & "," & _
               ValidateData.SQLDateTime(aggiornamento_data) & "," & _
               ValidateData.SQLString(aggiornamento_medico) & ")"
            rc = DB.execCommand_SQL(strSQL)
            Return rc
        End If

    End Function
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim strSQL As String

        strSQL = "SELECT * FROM tab_voci_fatture WHERE rowguid = '" & "{" & _rowguid.ToString & "}'"
        ' The status from Read comes back unchanged: "OK", "NF" or the query's error.
        rc = Read(strSQL, DB)
        If rc <> "OK" Then
            Return rc
        Else
            Return (rc)
        End If

    End Function

    ''' <summary>
    ''' Runs the query and loads the result through Load_Record. Zero rows gives "NF" and leaves
    ''' every field as it was.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim objDw As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_voci_fatture", objDw)
        If rc <> "OK" Then
            Return rc
        End If
        If objDw.Count > 0 Then
            rc = Load_Record(objDw)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Copies row 0 only and ignores any further rows. An empty view returns "NF" and changes
    ''' nothing.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then
            ' Assigned straight from the column value, so that column must hold a Guid.
            rowguid = Dw(0).Item("rowguid")
            prestazione = Dw.getStringValue(0, "prestazione", True)
            tariffa = Dw.getDoubleValue(0, "tariffa")
            soggetta_ritenuta = Dw.getStringValue(0, "soggetta_ritenuta", True)
            soggetta_iva = Dw.getStringValue(0, "soggetta_iva", True)
            aliquota_ritenuta = Dw.getDoubleValue(0, "aliquota_ritenuta")
            aliquota_iva = Dw.getDoubleValue(0, "aliquota_iva")
            quota_imponibile = Dw.getDoubleValue(0, "quota_imponibile")
            rigo_descrizione = Dw.getStringValue(0, "rigo_descrizione", True)
            rigo_codice = Dw.getStringValue(0, "rigo_codice", True)
            aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
            aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico", True)
            inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
            inserimento_medico = Dw.getStringValue(0, "inserimento_medico", True)
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
End Class

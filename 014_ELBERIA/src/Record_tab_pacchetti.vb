''' <summary>
''' Maps one row of tab_pacchetti, which pairs a package's descriptions and codes with a service's
''' codes and a repetition count, onto public fields and persists it through SQL text run on the SQL
''' object passed in. Each method returns and stores in rc "OK", "NF" for no row, or the error text.
''' Insert goes straight to a skeleton INSERT followed by Update, which stamps the current time and
''' user before UpdateNet rewrites every descriptive column. Reads by rowguid or by the pair of
''' regional codes go through Read into Load_Record. Delete removes the row and logs it with a
''' deletion type.
''' </summary>
Public Class Record_tab_pacchetti : Inherits SerializableData
    Public rowguid As Guid = System.Guid.NewGuid()
    Public descrizione_pacchetto As String = ""
    Public codice_regionale_pacchetto As String = "" ' obbligatorio
    Public codice_banca_dati_pacchetto As String  ' obbligatorio
    Public dm_pacchetto As String = ""
    Public descrizione_prestazione As String = ""
    Public codice_regionale_prestazione As String = ""
    Public codice_banca_dati_prestazione As String ' obbligatorio
    ''' <summary>
    ''' Defaults to 1 and is written through SQLInteger rather than SQLString.
    ''' </summary>
    Public ripetizioni As Integer = 1
    ''' <summary>
    ''' With no initializer, this holds DateTime's default value (year 1) until it is set or loaded,
    ''' and Insert writes it as it is.
    ''' </summary>
    Public inserimento_data As DateTime
    Public inserimento_medico As String
    Public aggiornamento_data As DateTime
    Public aggiornamento_medico As String

    ''' <summary>
    ''' Not serialized to XML, so the status stays local to this instance.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public rc As String = "NF"

    Public Function Insert(ByRef DB As SQL) As String

        ' In VB, comparing a Nothing string to "" with = yields True, so the uninitialized
        ' inserimento_medico also falls back to DB.CodiceFiscaleUtente.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim DW As myDataView = Nothing

        Dim strSQL As String

        ' No lookup precedes this INSERT, so no code is checked for emptiness or duplicates; the
        ' row holds only the key and the insertion stamp until Update fills the rest.
        strSQL = "INSERT tab_pacchetti (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
            "'{" & rowguid.ToString & "}'," & _
          SQLDateTime(inserimento_data) & "," & _
          SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then Return rc
        rc = Update(DB)
        Return rc
    End Function
    '***************************************************************
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String

        ' Writes the insertion stamp and author exactly as the object holds them, with no
        ' fallback, and UpdateNet keeps the object's own aggiornamento values.
        strSQL = "INSERT tab_pacchetti (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
            "'{" & rowguid.ToString & "}'," & _
          SQLDateTime(inserimento_data) & "," & _
          SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB)
        Return rc
    End Function
    '***************************************************************
    Public Function Update(ByRef DB As SQL) As String
        Dim DW As myDataView = Nothing
        ' Now() keeps the full date and time of the update. Delete uses Now() with the full time.
        aggiornamento_data = Now()
        ' The current user always replaces any aggiornamento_medico already on the object.
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB)
        Return rc
    End Function
    '********************************************************************
    Public Function UpdateNet(ByRef DB As SQL) As String

        Dim strSQL As String

        ' Every descriptive column is rewritten from the fields on each call, so a field left
        ' blank in the object blanks its column; the inserimento columns are never touched.
        strSQL = "UPDATE tab_pacchetti set" & _
            " descrizione_pacchetto = " & SQLString(descrizione_pacchetto) & _
            ",descrizione_prestazione = " & SQLString(descrizione_prestazione) & _
            ",dm_pacchetto = " & SQLString(dm_pacchetto) & _
            ",codice_regionale_pacchetto = " & SQLString(codice_regionale_pacchetto) & _
            ",codice_banca_dati_pacchetto = " & SQLString(codice_banca_dati_pacchetto) & _
            ",codice_regionale_prestazione = " & SQLString(codice_regionale_prestazione) & _
            ",codice_banca_dati_prestazione = " & SQLString(codice_banca_dati_prestazione) & _
            ",ripetizioni = " & SQLInteger(ripetizioni) & _
            ",aggiornamento_data = " & SQLDateTime(aggiornamento_data) & _
            ",aggiornamento_medico = " & SQLString(aggiornamento_medico) & _
           " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function
    '**********************************************************************
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "DELETE FROM tab_pacchetti " & _
          " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(strSQL)
        ' The log entry depends on the delete succeeding; if the log insert fails, the row is
        ' already removed and rc carries that error.
        If rc <> "OK" Then Return rc
        strSQL = "INSERT seltaren_cancellazioni " & _
            "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & _
        SQLString("tab_pacchetti") & "," & _
        SQLGuid(rowguid) & "," & _
        SQLDateTime(aggiornamento_data) & "," & _
        SQLString(aggiornamento_medico) & "," & _
        SQLString(tipo_canc) & ")"
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function
    '**********************************************************************
    Public Function ReadByGuid(_rowguid As Guid, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM tab_pacchetti" & _
           " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    '**********************************************************************
    Public Function ReadByCodiciSOLE(cod_reg_pacchetto As String, codice_regionale_prestazione As String, ByRef DB As SQL) As String
        ' Both regional codes must match; if several rows qualify, Load_Record takes only the
        ' first one returned.
        Dim strSQL As String = "SELECT * FROM tab_pacchetti" & _
           " WHERE codice_regionale_pacchetto = " & SQLString(cod_reg_pacchetto) & _
           " AND codice_regionale_prestazione = " & SQLString(codice_regionale_prestazione)
        rc = Read(strSQL, DB)
        Return rc
    End Function
    '****************************************************************************
    Private Function Read(strSQL As String, ByRef DB As SQL) As String
        Dim DW As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_pacchetti", DW)
        If rc <> "OK" Then Return rc
        ' No match gives "NF" and leaves the fields as they were, so the caller must check rc
        ' before using them.
        If DW.Count > 0 Then
            rc = Load_Record(DW)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    '********************************************************************
    Public Function Load_Record(Dw As myDataView) As String
        If Dw.Count > 0 Then

            ' A DBNull rowguid makes this cast throw instead of returning a status.
            Me.rowguid = CType(Dw(0)("rowguid"), System.Guid)
            Me.descrizione_pacchetto = Dw.getStringValue(0, "descrizione_pacchetto")
            Me.descrizione_prestazione = Dw.getStringValue(0, "descrizione_prestazione")
            Me.dm_pacchetto = Dw.getStringValue(0, "dm_pacchetto")
            Me.codice_regionale_pacchetto = Dw.getStringValue(0, "codice_regionale_pacchetto")
            Me.codice_regionale_prestazione = Dw.getStringValue(0, "codice_regionale_prestazione")
            Me.codice_banca_dati_pacchetto = Dw.getStringValue(0, "codice_banca_dati_pacchetto")
            Me.codice_banca_dati_prestazione = Dw.getStringValue(0, "codice_banca_dati_prestazione")
            ' CInt converts whatever getIntegerValue returns; a value outside the Integer range
            ' throws an OverflowException.
            Me.ripetizioni = CInt(Dw.getIntegerValue(0, "ripetizioni"))
            Me.aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
            Me.aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico")
            Me.inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
            Me.inserimento_medico = Dw.getStringValue(0, "inserimento_medico")
            Me.rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc
    End Function
    '*********************************************************************
End Class

''' <summary>
''' The other half of Record_Esenzione: reads one row of seltaren_esenzioni, the columns
''' getUpsertQuery writes. Rows of a network archive are decoded after loading.
''' </summary>
Partial Public Class Record_Esenzione

    ''' <summary>
    ''' Fills the fields from row riga of Dw and returns rc: "OK" when the view has any row, or "NF"
    ''' when it is empty, in which case every field keeps its current value.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            ' rowguid is cast with no null test, so the row must carry one; a DBNull there raises
            ' InvalidCastException.
            rowguid = CType(Dw.Item(riga)("rowguid"), Guid)
            ' A NULL codice leaves the current value, which is Guid.Empty on a new object.
            If Not IsDBNull(Dw.Item(riga)("codice")) Then
                codice = CType(Dw.Item(riga)("codice"), Guid)
            End If
            esenzione = Dw.getStringValue(riga, "esenzione")
            numero = Dw.getStringValue(riga, "numero")
            codice_seltaren = Dw.getStringValue(riga, "codice_seltaren")
            nota_cuf = Dw.getStringValue(riga, "nota_cuf")
            codice_ssn = Dw.getStringValue(riga, "codice_ssn")
            stampa_farmaci = Dw.getStringValue(riga, "stampa_farmaci")
            stampa_esami = Dw.getStringValue(riga, "stampa_esami")
            tipo_esenzione = Dw.getStringValue(riga, "tipo_esenzione")
            certificata_MeF = Dw.getStringValue(riga, "certificata_MeF")
            m_Codice_Alias_DB = Dw.getStringValue(riga, "alias")
            _totale = Dw.getStringValue(riga, "totale")
            ' StringToBool trims and upper-cases the text, so " s " and "S" give True, while "N",
            ' an empty cell or any other text gives False; the same rule holds for personalizzata,
            ' bloccata, the two aperta flags and valida.
            status = StringToBool(Dw.getStringValue(riga, "status"))
            m_Biffatura_R_DB = Dw.getStringValue(riga, "biffatura_R")
            codice_regione = Dw.getStringValue(riga, "codice_regione")
            personalizzata = StringToBool(Dw.getStringValue(riga, "personalizzata"))
            bloccata = StringToBool(Dw.getStringValue(riga, "bloccata"))
            max_pezzi = Dw.getIntegerValue(riga, "max_pezzi")
            sesso = Dw.getIntegerValue(riga, "sesso")
            EsenzioneAperta_Farmaci = StringToBool(Dw.getStringValue(riga, "aperta_farmaci"))
            EsenzioneAperta_Prestazioni = StringToBool(Dw.getStringValue(riga, "aperta_prestazioni"))
            valida = StringToBool(Dw.getStringValue(riga, "valida"))
            inizio_validita = Dw.getDateTimeValue(riga, "inizio_validita")
            scadenza = Dw.getDateTimeValue(riga, "scadenza")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            codice_banca_dati = Dw.getStringValue(riga, "codice_banca_dati")
            cim = Dw.getStringValue(riga, "cim")
            ' Decoding runs only when the SQL object names a network archive. It is the last step,
            ' after every column has been copied; a local archive leaves the values as read.
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

End Class

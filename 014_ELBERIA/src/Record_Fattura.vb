''' <summary>
''' Maps one row of the seltaren_fatture table to properties and moves it between object and
''' database through SQL text built by concatenation. A new object asks the table for the highest
''' numero of the current year and proposes the next one. Insert and InsertNet first write a row
''' holding only rowguid and the insertion fields, then fill every other column through UpdateNet.
''' IsDuplicated runs before each write and refuses a numero/anno pair already held by a different
''' rowguid. When DB.Archivio_Rete is non-empty, nine text fields pass through Security.code before
''' writing and Security.decode after writing or loading, so between calls the object holds them as
''' read.
''' </summary>
Public Class Record_Fattura
    Inherits SerializableData
    Implements INetRecord

    Public Const TableName As String = "seltaren_fatture"
    ''' <summary>
    ''' Backing value for the INetRecord.TableName implementation below, initialised from the
    ''' TableName constant.
    ''' </summary>
    Private _myTableName As String = TableName

    ''' <summary>
    ''' A fresh Guid per instance; it is the key in every UPDATE, DELETE and ReadByGuid WHERE
    ''' clause, and the identity IsDuplicated compares against.
    ''' </summary>
    Public Property rowguid As Guid = Guid.NewGuid Implements INetRecord.rowguid
    Public Property codice As Guid = Guid.Empty
    Public Property data As Date = Today
    ''' <summary>
    ''' Defaults to the current year, which the constructor uses to pick numero; IsDuplicated later
    ''' overwrites it with Year(data), so a record dated 31/12/2023 is written with anno 2023
    ''' whatever this default was.
    ''' </summary>
    Public Property anno As Integer = Year(Today)
    Public Property numero As Integer = 0
    Public Property intestazione As String = ""
    Public Property indirizzo As String = ""
    Public Property comune As String = ""
    Public Property cap As String = ""
    Public Property provincia As String = ""
    Public Property codice_fiscale As String = ""
    Public Property partita_iva As String = ""
    Public Property totale_fattura As Double = 0
    Public Property imponibile_ritenuta As Double = 0
    Public Property ritenuta As Double = 0
    Public Property imponibile_iva As Double = 0
    Public Property iva As Double = 0
    Public Property bollo As Double = 0
    Public Property esente_iva As String = "S"
    Public Property esente_bollo As String = "N"
    Public Property nota As String = ""
    Public Property totale_da_pagare As Double = 0
    Public Property rigo_descrizione As String = ""
    Public Property rigo_codice As String = ""
    ''' <summary>
    ''' Audit fields: the constructor fills them, Update restamps the aggiornamento pair, and Delete
    ''' reuses that pair as the log values.
    ''' </summary>
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione

    Private ReadOnly Property myTableName As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property

    Private mySec As New Security()
    ''' <summary>
    ''' Excluded from XML serialization; every method stores its last result code here, such as
    ''' "OK", "NF" or "DK", as well as returning it.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Replaces the nine free-text fields in place with mySec.code output; rigo_codice, the esente
    ''' flags, dates and amounts are never passed through it. UpdateNet pairs each call with decode.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        intestazione = mySec.code(intestazione, False)
        indirizzo = mySec.code(indirizzo, False)
        comune = mySec.code(comune, False)
        cap = mySec.code(cap, False)
        provincia = mySec.code(provincia, False)
        codice_fiscale = mySec.code(codice_fiscale, False)
        partita_iva = mySec.code(partita_iva, False)
        nota = mySec.code(nota, False)
        rigo_descrizione = mySec.code(rigo_descrizione, False)
    End Sub

    ''' <summary>
    ''' Applies mySec.decode to the same nine fields that code transforms; Load_Record calls it
    ''' after reading when Archivio_Rete is non-empty.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        intestazione = mySec.decode(intestazione, False)
        indirizzo = mySec.decode(indirizzo, False)
        comune = mySec.decode(comune, False)
        cap = mySec.decode(cap, False)
        provincia = mySec.decode(provincia, False)
        codice_fiscale = mySec.decode(codice_fiscale, False)
        partita_iva = mySec.decode(partita_iva, False)
        nota = mySec.decode(nota, False)
        rigo_descrizione = mySec.decode(rigo_descrizione, False)
    End Sub

    ''' <summary>
    ''' Stamps both audit user fields with DB.CodiceFiscaleUtente and both audit dates with the
    ''' current time before proposing an invoice number.
    ''' </summary>
    Public Sub New(ByRef DB As SQL)
        inserimento_medico = DB.CodiceFiscaleUtente
        aggiornamento_medico = DB.CodiceFiscaleUtente
        inserimento_data = Now()
        aggiornamento_data = Now()
        ' String literal converted implicitly to Date.
        ultima_sincronizzazione = "01/01/1800"
        'inizializzazione numero fattura
        Dim Dw As myDataView = Nothing
        ' Only the first row of the descending list is read: if the current year holds numeri 1 to
        ' 7, numero becomes 8; an empty year gives 1, and a failed query leaves 0.
        Dim strSQL As String = "SELECT numero FROM seltaren_fatture WHERE anno = " & anno & " ORDER BY numero DESC"
        Dim myRC As String = DB.getView(Dw, strSQL, TableName)
        If myRC = "OK" Then
            If Dw.Count = 0 Then
                numero = 1
            Else
                numero = Dw.getIntegerValue(0, "numero") + 1
            End If
        Else
            numero = 0
        End If
        Dw.Dispose()
        ' Marks the fresh object as not loaded from the table.
        rc = "NF"
    End Sub

    Private Function IsDuplicated(ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing

        ' Recomputed from data so the anno written and checked always matches the invoice date.
        anno = Year(data)

        Dim myQUERY As String = "SELECT * FROM seltaren_fatture WHERE " & _
                "numero = " & numero & " " & _
                "AND anno = " & anno
        rc = DB.getView(Dw, myQUERY, TableName)
        If rc <> "OK" Then
            Return rc
        Else
            If Dw.Count > 0 Then
                ' A hit with the same rowguid is this record's own row, as when updating an
                ' existing invoice, and passes; only a different rowguid yields "DK". Example: a
                ' new object proposing 5/2024 while another row holds 5/2024 gets "DK". Only the
                ' first matching row is compared.
                If Dw.getGuidValue(0, "rowguid").Equals(rowguid) = False Then
                    Dw.Dispose()
                    rc = "DK"
                    Return rc
                End If
            End If
        End If
        Dw.Dispose()

        rc = "OK"
        Return rc
    End Function

    ''' <summary>
    ''' IsDuplicated runs here and again inside UpdateNet; the second run finds the skeleton row
    ''' just inserted, whose rowguid matches, so it passes.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        ' Fills the insertion user only when empty, so a value already set on the object is kept.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        rc = IsDuplicated(DB)
        If rc <> "OK" Then Return rc
        Dim strSQL = "INSERT seltaren_fatture (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Unlike Insert, leaves inserimento_medico and the aggiornamento fields as they are on the
    ''' object and calls UpdateNet directly, so no audit stamp is refreshed.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        rc = IsDuplicated(DB)
        If rc <> "OK" Then Return rc
        Dim strSQL = "INSERT seltaren_fatture (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Restamps aggiornamento_data and aggiornamento_medico before writing, then delegates the
    ''' whole write to UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' With return_script True the duplicate check still queries the database, but the UPDATE is
    ''' returned with a trailing ";" instead of executed. Both paths call decode afterwards, so the
    ''' object is back to its read form either way.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, ByVal return_script As Boolean) As String
        Dim myFlusso As String = ""

        rc = IsDuplicated(DB)
        If rc <> "OK" Then Return rc
        If DB.Archivio_Rete <> "" Then
            ' The listed text fields are encoded in place, so the UPDATE below writes the encoded
            ' form. decode() afterwards turns them back into plain text on this object.
            code()
            ' Appended only when Archivio_Rete is non-empty; otherwise ultima_sincronizzazione is
            ' left unchanged in the table.
            myFlusso = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now())
        End If

        ' Writes every column except rowguid and ultima_sincronizzazione, and clears
        ' token_postazione to an empty string on each update.
        Dim strSQL = _
            "UPDATE seltaren_fatture set " & _
                "codice = " & ValidateData.SQLGuid(codice) & "," & _
                "data = " & ValidateData.SQLDateTime(data) & "," & _
                "anno = " & ValidateData.SQLInteger(anno) & "," & _
                "numero = " & ValidateData.SQLInteger(numero) & "," & _
                "intestazione = " & ValidateData.SQLString(intestazione, 0, True) & "," & _
                "indirizzo = " & ValidateData.SQLString(indirizzo, 0, True) & "," & _
                "comune = " & ValidateData.SQLString(comune, 0, True) & "," & _
                "cap = " & ValidateData.SQLString(cap, 0, True) & "," & _
                "provincia = " & ValidateData.SQLString(provincia, 0, True) & "," & _
                "codice_fiscale = " & ValidateData.SQLString(codice_fiscale, 0, True) & "," & _
                "partita_iva = " & ValidateData.SQLString(partita_iva, 0, True) & "," & _
                "totale_fattura = " & ValidateData.SQLDouble(totale_fattura) & "," & _
                "imponibile_ritenuta = " & ValidateData.SQLDouble(imponibile_ritenuta) & "," & _
                "ritenuta = " & ValidateData.SQLDouble(ritenuta) & "," & _
                "imponibile_iva = " & ValidateData.SQLDouble(imponibile_iva) & "," & _
                "iva = " & ValidateData.SQLDouble(iva) & "," & _
                "bollo = " & ValidateData.SQLDouble(bollo) & "," & _
                "esente_iva = " & ValidateData.SQLString(esente_iva, 0, True) & "," & _
                "esente_bollo = " & ValidateData.SQLString(esente_bollo, 0, True) & "," & _
                "nota = " & ValidateData.SQLString(nota, 0, True) & "," & _
                "totale_da_pagare = " & ValidateData.SQLDouble(totale_da_pagare) & "," & _
                "rigo_descrizione = " & ValidateData.SQLString(rigo_descrizione, 0, True) & "," & _
                "rigo_codice = " & ValidateData.SQLString(rigo_codice, 0, True) & "," & _
                "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," & _
                "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," & _
                "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                "token_postazione = ''" & myFlusso & " " & _
            "WHERE rowguid = '{" & rowguid.ToString & "}'"

        If return_script = True Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        End If

        rc = DB.ExecCommand(strSQL)

        If DB.Archivio_Rete <> "" Then decode()

        Return rc
    End Function

    ''' <summary>
    ''' Deletes the row, then logs the table name, rowguid, timestamp, user and tipo_canc, "AUT" by
    ''' default, into seltaren_cancellazioni. If the DELETE fails, no log row is written; the
    ''' restamped aggiornamento fields exist only on the object.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL = "DELETE FROM seltaren_fatture " & _
                    " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        ' inserisce la cancellazione
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName, 0, True) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' Looks up by key and returns "NF" when no row matches.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_fatture WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Looks up by the numero/anno pair, which IsDuplicated keeps unique across rowguids.
    ''' </summary>
    Public Function ReadByNumero(ByVal _numero As Integer, ByVal _anno As Integer, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_fatture WHERE numero = " & _numero & " AND anno = " & _anno
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Shared by both lookups: "NF" on zero rows, otherwise only the first row is loaded.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then Return rc
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB)
        Else
            rc = "NF"
        End If
        Dw.Dispose()

        Return rc
    End Function

    ''' <summary>
    ''' Copies row riga, default 0, into the properties. A null codice leaves the current value,
    ''' Guid.Empty on a fresh object. An empty view returns "NF" and changes nothing.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = CType(Dw(riga)("rowguid"), Guid)
            If IsDBNull(Dw(riga)("codice")) = False Then
                codice = CType(Dw(riga)("codice"), Guid)
            End If
            data = Dw.getDateTimeValue(riga, "data")
            anno = Dw.getIntegerValue(riga, "anno")
            numero = Dw.getIntegerValue(riga, "numero")
            intestazione = Dw.getStringValue(riga, "intestazione", True)
            indirizzo = Dw.getStringValue(riga, "indirizzo", True)
            comune = Dw.getStringValue(riga, "comune", True)
            cap = Dw.getStringValue(riga, "cap", True)
            provincia = Dw.getStringValue(riga, "provincia", True)
            codice_fiscale = Dw.getStringValue(riga, "codice_fiscale", True)
            partita_iva = Dw.getStringValue(riga, "partita_iva", True)
            totale_fattura = Dw.getDoubleValue(riga, "totale_fattura")
            imponibile_ritenuta = Dw.getDoubleValue(riga, "imponibile_ritenuta")
            ritenuta = Dw.getDoubleValue(riga, "ritenuta")
            imponibile_iva = Dw.getDoubleValue(riga, "imponibile_iva")
            iva = Dw.getDoubleValue(riga, "iva")
            bollo = Dw.getDoubleValue(riga, "bollo")
            esente_iva = Dw.getStringValue(riga, "esente_iva", True)
            esente_bollo = Dw.getStringValue(riga, "esente_bollo", True)
            nota = Dw.getStringValue(riga, "nota", True)
            totale_da_pagare = Dw.getDoubleValue(riga, "totale_da_pagare")
            rigo_descrizione = Dw.getStringValue(riga, "rigo_descrizione", True)
            rigo_codice = Dw.getStringValue(riga, "rigo_codice", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            ' Turns the nine fields written by code back into their read form so callers see them
            ' as they were before encoding.
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone shares the same mySec Security instance
    ''' as the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' Exposes InsertNet through the INetRecord interface under a different member name.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function

    ''' <summary>
    ''' Interface overload that always executes the UPDATE rather than returning the script.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function

End Class

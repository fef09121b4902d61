' Maps one row of tab_fildb, keyed by rowguid, to an object whose properties mirror its columns,
' and returns each database call's outcome as a string that is also kept in rc. Writes go in two
' steps: a minimal INSERT creates the row, then UpdateNet's single UPDATE fills every column.
' Reads go through Read, which fetches a view and hands its first row to Load_Record. When
' DB.Archivio_Rete is non-empty, code() runs before values are formatted into a write and decode()
' runs after, and also after a load. Delete removes the row and then logs the removal in
' seltaren_cancellazioni.
Imports System.Xml.Serialization
Imports System
Imports System.ComponentModel
Public Class Record_Prontuario
    Inherits SerializableData
    Implements INetRecord


    ''' <summary>
    ''' Shared by Read, as the view's table name, and by Delete, as the table recorded in the
    ''' deletion log.
    ''' </summary>
    Public Const TableName As String = "tab_fildb"

    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
    Private mySec As New Security
    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property codice_prodotto As String
    Public Property descrizione As String
    Public Property prezzo_1_in_euro As Double
    Public Property atc_gmp As String
    Public Property principio_attivo As String
    Public Property commercio As Char
    Public Property regime_ssn_1 As String
    Public Property regime_ssn_desc As String
    Public Property classe_1 As String
    Public Property note_sulla_prescrizione_1 As String
    Public Property note_sulla_prescrizione_desc As String
    Public Property tipo_prodotto As String
    Public Property tipo_prodotto_desc As String
    Public Property prezzo_massimo_rimborso_euro As Double
    Public Property note As String
    Public Property tipo_ricetta_1 As String
    Public Property tipo_ricetta_desc As String
    Public Property prescrivibilita_1 As String
    Public Property prescrivibilita_desc As String
    Private Property inserimento_data As Date Implements INetRecord.inserimento_data
    Private Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione

    ''' <summary>
    ''' Kept out of XML serialization, so a serialized record never carries a stale result; "NF"
    ''' marks no matching row and "OK" marks success in the shown code.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Builds one UPDATE that rewrites every data column of the row whose rowguid matches. With
    ''' return_script True the statement is returned with a trailing ";" and never executed, and rc
    ''' keeps its previous value.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False) As String

        Dim LastSyncTime As String = ""
        ' The sync timestamp column is written only when Archivio_Rete is set; otherwise
        ' ultima_sincronizzazione is left unchanged in the row.
        If DB.Archivio_Rete <> "" Then
            ' code() runs before the values are formatted into the query, and decode() runs after
            ' execution, or before the statement is returned when return_script is True.
            code()
            LastSyncTime = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now())
        End If

        ' token_postazione is cleared on every update. The rowguid is wrapped in braces to match
        ' the literal form that Insert, InsertNet and the read methods also use.
        Dim myQuery As String = "UPDATE tab_fildb set " &
                                "codice_prodotto = " & ValidateData.SQLString(codice_prodotto, 0, True) & "," &
                                "descrizione = " & ValidateData.SQLString(descrizione, 0, True) & "," &
                                "prezzo_1_in_euro = " & ValidateData.SQLDouble(prezzo_1_in_euro) & "," &
                                "atc_gmp = " & ValidateData.SQLString(atc_gmp, 0, True) & "," &
                                "principio_attivo = " & ValidateData.SQLString(principio_attivo, 0, True) & "," &
                                "commercio = " & ValidateData.SQLString(commercio, 0, True) & "," &
                                "regime_ssn_1 = " & ValidateData.SQLString(regime_ssn_1, 0, True) & "," &
                                "regime_ssn_desc = " & ValidateData.SQLString(regime_ssn_desc, 0, True) & "," &
                                "classe_1 = " & ValidateData.SQLString(classe_1, 0, True) & "," &
                                "tipo_ricetta_1 = " & ValidateData.SQLString(tipo_ricetta_1, 0, True) & "," &
                                "tipo_ricetta_desc = " & ValidateData.SQLString(tipo_ricetta_desc, 0, True) & "," &
                                "prescrivibilita_1 = " & ValidateData.SQLString(prescrivibilita_1, 0, True) & "," &
                                "prescrivibilita_desc = " & ValidateData.SQLString(prescrivibilita_desc, 0, True) & "," &
                                "note_sulla_prescrizione_1 = " & ValidateData.SQLString(note_sulla_prescrizione_1, 0, True) & "," &
                                "note_sulla_prescrizione_desc = " & ValidateData.SQLString(note_sulla_prescrizione_desc, 0, True) & "," &
                                "tipo_prodotto = " & ValidateData.SQLString(tipo_prodotto, 0, True) & "," &
                                "tipo_prodotto_desc = " & ValidateData.SQLString(tipo_prodotto_desc, 0, True) & "," &
                                "note = " & ValidateData.SQLString(note, 0, True) & "," &
                                "prezzo_massimo_rimborso_euro = " & ValidateData.SQLDouble(prezzo_massimo_rimborso_euro) & "," &
                                "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," &
                                "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," &
                                "token_postazione = ''" & LastSyncTime & " WHERE rowguid = '{" & rowguid.ToString & "}'"

        ' decode() must still run on this path so the object's properties are restored after
        ' code() even though nothing is executed.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return myQuery & ";"
        Else
            ' The command result is stored before decode(), so decode cannot affect what is
            ' returned.
            rc = DB.ExecCommand(myQuery)
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            Return rc
        End If

    End Function

    Public Sub code() Implements INetRecord.code

    End Sub
    Sub decode() Implements INetRecord.decode

    End Sub

    ''' <summary>
    ''' A new record gets a fresh Guid, so Insert can create a row without reading one first, and
    ''' starts with rc = "NF" because nothing has been read or written yet.
    ''' </summary>
    Sub New()

        rowguid = Guid.NewGuid
        codice_prodotto = ""
        descrizione = ""
        prezzo_1_in_euro = 0
        atc_gmp = ""
        principio_attivo = ""
        ' commercio is a Char, so the default is the single character S.
        commercio = "S"c
        regime_ssn_1 = "3"
        regime_ssn_desc = "3"
        classe_1 = "C"
        tipo_ricetta_1 = ""
        tipo_ricetta_desc = ""
        prescrivibilita_1 = ""
        prescrivibilita_desc = ""
        note_sulla_prescrizione_1 = ""
        note_sulla_prescrizione_desc = ""
        tipo_prodotto = "E"
        tipo_prodotto_desc = ""
        prezzo_massimo_rimborso_euro = 0
        note = ""
        aggiornamento_medico = ""
        aggiornamento_data = Now()
        ultima_sincronizzazione = CDate("01/01/1800")
        rc = "NF"

    End Sub


    ''' <summary>
    ''' Stamps the current user as aggiornamento_medico before the stub INSERT. Update then restamps
    ''' the date and writes the remaining columns, so the final row carries the time of the update,
    ''' not of the insert.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String

        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim myQ As String = "INSERT tab_fildb (rowguid,aggiornamento_data,aggiornamento_medico) VALUES(" &
                            "'{" & rowguid.ToString & "}'," &
                            ValidateData.SQLDateTime(aggiornamento_data) & "," &
                            ValidateData.SQLString(aggiornamento_medico, 0, True) & ")"

        rc = DB.ExecCommand(myQ)

        ' If the stub row could not be created, Update is skipped and the insert's error string is
        ' returned.
        If rc <> "OK" Then
            Return rc
        End If

        rc = Update(DB)

        Return rc

    End Function

    ''' <summary>
    ''' Unlike Insert, this keeps the existing aggiornamento_data and aggiornamento_medico instead
    ''' of stamping the current user and time, so a record can be copied with its original audit
    ''' values.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String

        Dim myQ As String = "INSERT tab_fildb (rowguid,aggiornamento_data,aggiornamento_medico) VALUES(" &
                            "'{" & rowguid.ToString & "}'," &
                            ValidateData.SQLDateTime(aggiornamento_data) & "," &
                            ValidateData.SQLString(aggiornamento_medico, 0, True) & ")"

        rc = DB.ExecCommand(myQ)

        If rc <> "OK" Then
            Return rc
        End If

        ' Calls UpdateNet directly rather than Update, which is what preserves the audit fields.
        rc = UpdateNet(DB, False)

        Return rc

    End Function

    ''' <summary>
    ''' Stamps time and user, then delegates; any failure string from UpdateNet is returned
    ''' unchanged.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String

        aggiornamento_data = Now()

        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB, False)

        Return rc

    End Function

    Public Function ReadByGuid(_rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid

        Dim myQ As String = "SELECT * FROM tab_fildb WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(myQ, DB)
        Return rc

    End Function

    ''' <summary>
    ''' Single quotes in AIC are doubled so the value stays inside the SQL literal; for example, O'X
    ''' becomes O''X.
    ''' </summary>
    Public Function ReadByAic(AIC As String, ByRef DB As SQL) As String

        Dim myQ As String = "SELECT * FROM frm_fildb WHERE codice_prodotto = '" & Replace(AIC, "'", "''") & "'"
        rc = Read(myQ, DB)
        Return rc

    End Function

    ''' <summary>
    ''' The row is deleted first. The deletion is logged in seltaren_cancellazioni only if the delete
    ''' returned "OK". If logging fails, the row is already gone, and the returned rc is the logging
    ''' result.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete

        aggiornamento_data = Now()
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim myQuery As String = "DELETE FROM tab_fildb  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(myQuery)

        ' A failed delete returns at once, so no log row is written for a row that still exists.
        If rc <> "OK" Then Return rc

        myQuery = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" &
            ValidateData.SQLString(TableName, 0, True) & "," &
            ValidateData.SQLGuid(rowguid) & "," &
            ValidateData.SQLDateTime(aggiornamento_data) & "," &
            ValidateData.SQLString(aggiornamento_medico, 0, True) & "," &
            ValidateData.SQLString(tipo_canc, 0, True) &
            ")"

        rc = DB.ExecCommand(myQuery)
        Return rc

    End Function

    ''' <summary>
    ''' Only the first returned row is loaded, even if the query matches several; a getView error
    ''' string is passed through untouched.
    ''' </summary>
    Private Function Read(strSQL As String, ByRef DB As SQL) As String

        Dim myDW As myDataView = Nothing
        rc = DB.getView(myDW, strSQL, TableName)

        If rc <> "OK" Then Return rc
        If myDW.Count > 0 Then

            rc = Load_Record(myDW, DB, 0)

        Else

            rc = "NF"

        End If

        Return rc

    End Function

    ''' <summary>
    ''' Fills the object from row riga of the view. Nullable text columns go through the view's
    ''' getters, while rowguid is taken directly from the row item.
    ''' </summary>
    Public Function Load_Record(Dw As myDataView, ByRef DB As SQL, Optional riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            rowguid = Dw(riga).Item("rowguid")
            descrizione = Dw.getStringValue(riga, "descrizione", True)
            codice_prodotto = Dw.getStringValue(riga, "codice_prodotto", True)
            prezzo_1_in_euro = Dw.getDoubleValue(riga, "prezzo_1_in_euro")
            prezzo_massimo_rimborso_euro = Dw.getDoubleValue(riga, "prezzo_massimo_rimborso_euro")
            atc_gmp = Dw.getStringValue(riga, "atc_gmp", True)
            principio_attivo = Dw.getStringValue(riga, "principio_attivo", True)
            ' CChar keeps only the first character of the stored text; for example, "SN" becomes
            ' "S"c.
            commercio = CChar(Dw.getStringValue(riga, "commercio", True))
            regime_ssn_1 = Dw.getStringValue(riga, "regime_ssn_1", True)
            regime_ssn_desc = Dw.getStringValue(riga, "regime_ssn_desc", True)
            classe_1 = Dw.getStringValue(riga, "classe_1", True)
            tipo_ricetta_1 = Dw.getStringValue(riga, "tipo_ricetta_1", True)
            tipo_ricetta_desc = Dw.getStringValue(riga, "tipo_ricetta_desc", True)
            prescrivibilita_1 = Dw.getStringValue(riga, "prescrivibilita_1", True)
            prescrivibilita_desc = Dw.getStringValue(riga, "prescrivibilita_desc", True)
            note_sulla_prescrizione_1 = Dw.getStringValue(riga, "note_sulla_prescrizione_1", True)
            note_sulla_prescrizione_desc = Dw.getStringValue(riga, "note_sulla_prescrizione_desc", True)
            tipo_prodotto = Dw.getStringValue(riga, "tipo_prodotto", True)
            tipo_prodotto_desc = Dw.getStringValue(riga, "tipo_prodotto_desc", True)
            note = Dw.getStringValue(riga, "note", True)
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' decode() runs only after every field is assigned, so it sees the complete loaded
            ' record.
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
    ''' MemberwiseClone makes a shallow copy: the clone gets its own property values but shares the
    ''' same Security instance in mySec.
    ''' </summary>
    Function clone() As Object Implements INetRecord.clone
        clone = MemberwiseClone()
    End Function

    ''' <summary>
    ''' Interface entry point that forwards to InsertNet, preserving the audit fields.
    ''' </summary>
    Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet

        Return InsertNet(DB)

    End Function

    ''' <summary>
    ''' Interface overload that always executes the update and never returns only the script.
    ''' </summary>
    Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet

        Return UpdateNet(DB, False)

    End Function

End Class

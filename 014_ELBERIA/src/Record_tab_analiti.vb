' Maps one row of the tab_analiti table to public fields and reads and writes that row with SQL
' text built from those fields. Every statement goes through the SQL object passed in. The outcome
' is kept in rc and also returned. Insert adds a row holding only the key and the insertion
' fields, then calls Update, which calls UpdateNet to write every other column matched by rowguid.
' The read methods build a SELECT and pass it to Read, which hands the first returned row to
' Load_Record.
Option Explicit On 
Imports System

Public Class Record_tab_analiti
    Inherits SerializableData
    ''' <summary>
    ''' Key of the row: UpdateNet, Delete and ReadByGuid all match on it, written as plain Guid text
    ''' with no braces.
    ''' </summary>
    Public rowguid As Guid
    Public codice As String
    Public codice_regionale As String
    Public prestazione As String
    Public descrizione_analita As String
    Public codice_analita As String
    Public riferimento As String
    Public ordine As Integer
    Public codice_banca_dati As String
    Public codice_banca_dati_prestazione As String
    Public atteso_esito As Boolean
    Public catalogo As String
    Public inserimento_data As Date
    Public inserimento_medico As String
    Public aggiornamento_data As Date
    Public aggiornamento_medico As String

    ''' <summary>
    ''' Status of the last operation: "OK", "NF" for no row, or the text returned by a failing SQL
    ''' call. It is excluded from XML serialization, so a serialized copy never carries it.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public rc As String

    ''' <summary>
    ''' Returns the inherited shallowCopy cast to this type; the DB argument plays no part in the
    ''' copy.
    ''' </summary>
    Public Function clone(ByVal DB As SQL) As Record_tab_analiti
        Dim c As Record_tab_analiti = shallowCopy()
        Return c
    End Function

    ''' <summary>
    ''' Each new instance gets a fresh Guid, so it already has a key for Insert. The date fields
    ''' stay at Date's default value and the doctor fields are not set, so Insert writes whatever
    ''' the caller has placed in them.
    ''' </summary>
    Public Sub New()
        rowguid = Guid.NewGuid()
        codice = ""
        codice_regionale = ""
        prestazione = ""
        descrizione_analita = ""
        codice_analita = ""
        riferimento = ""
        ordine = 0
        codice_banca_dati = ""
        codice_banca_dati_prestazione = ""
        atteso_esito = False
        catalogo = ""
        rc = "NF"
    End Sub



    ''' <summary>
    ''' Runs in two steps. If the first INSERT does not return "OK", its message is returned and
    ''' Update is skipped. If Update then fails, the row stays in the table with only rowguid and
    ''' the insertion fields filled.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        Dim strSQL As String
        strSQL = "INSERT tab_analiti (rowguid,inserimento_data,inserimento_medico) VALUES('" & rowguid.ToString & "'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        rc = Update(DB)
        Return rc
    End Function
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim sql As String
        sql = "INSERT tab_analiti (rowguid,inserimento_data,inserimento_medico) VALUES('" & rowguid.ToString & "'," & ValidateData.SQLDateTime(inserimento_data) & "," & ValidateData.SQLString(inserimento_medico) & ")"
        rc = DB.execCommand_SQL(sql)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Only delegates to UpdateNet, so aggiornamento_data and aggiornamento_medico are saved
    ''' exactly as the caller set them, with no automatic stamp.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = UpdateNet(DB)

        Return rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL) As String
        Dim sql As String
        ' The boolean atteso_esito is stored as the string from BoolToString. Load_Record turns it
        ' back with StringToBool, so both sides must agree on that string form.
        sql = "UPDATE tab_analiti set codice = " & ValidateData.SQLString(codice) & _
        ",codice_regionale = " & ValidateData.SQLString(codice_regionale) & _
        ",prestazione = " & ValidateData.SQLString(prestazione) & _
        ",descrizione_analita = " & ValidateData.SQLString(descrizione_analita) & _
        ",codice_analita = " & ValidateData.SQLString(codice_analita) & _
        ",riferimento = " & ValidateData.SQLString(riferimento) & _
        ",atteso_esito = " & ValidateData.SQLString(ValidateData.BoolToString(atteso_esito)) & _
        ",catalogo = " & ValidateData.SQLString(catalogo) & _
        ",ordine = " & ValidateData.SQLInteger(ordine) & _
        ",codice_banca_dati = " & ValidateData.SQLString(codice_banca_dati) & _
        ",codice_banca_dati_prestazione = " & ValidateData.SQLString(codice_banca_dati_prestazione) & _
        ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
        ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) & _
        " WHERE rowguid = '" & rowguid.ToString & "'"
        rc = DB.execCommand_SQL(sql)
        Return rc
    End Function

    ''' <summary>
    ''' The deletion log row is written only when the DELETE returns "OK". It records the current
    ''' time, the aggiornamento_medico held in the object, and tipo_canc, which is "AUT" when no
    ''' value is given.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String
        Dim sql As String
        sql = "DELETE FROM tab_analiti " & " WHERE rowguid = '" & rowguid.ToString & "'"
        rc = DB.execCommand_SQL(sql)
        If rc <> "OK" Then
            Return rc
        End If

        ' rc from this INSERT is what the caller gets back, so a failed log write is reported even
        ' though the row is already deleted.
        sql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString("tab_analiti") & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(Now) & "," & ValidateData.SQLString(aggiornamento_medico) & "," & ValidateData.SQLString(tipo_canc) & ")"
        rc = DB.execCommand_SQL(sql)

        Return rc
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim sql As String
        sql = "SELECT * FROM tab_analiti WHERE rowguid = '" & _rowguid.ToString & "'"
        rc = Read(sql, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Both codes must match. If several rows qualify, Load_Record keeps only the first one the
    ''' view returns.
    ''' </summary>
    Public Function ReadByCodiciBancaDati(ByVal codice_banca_dati_analita As String, ByVal codice_banca_dati_prestazione_Associata As String, ByRef DB As SQL) As String
        Dim sql As String
        sql = "SELECT * FROM tab_analiti WHERE codice_banca_dati = " & ValidateData.SQLString(codice_banca_dati_analita) & " AND codice_banca_dati_prestazione = " & ValidateData.SQLString(codice_banca_dati_prestazione_Associata)
        rc = Read(sql, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Shared by both readers: a query error is returned as is, an empty result gives "NF", and
    ''' otherwise the first row is loaded.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, "tab_analiti", Dw)
        If rc <> "OK" Then
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Load_Record(Dw)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Reads only row 0. An empty view leaves every field unchanged and returns "NF".
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then
            rowguid = CType(Dw(0).Item("rowguid"), Guid)
            codice = Dw.getStringValue(0, "codice", True)
            codice_regionale = Dw.getStringValue(0, "codice_regionale", True)
            prestazione = Dw.getStringValue(0, "prestazione", True)
            descrizione_analita = Dw.getStringValue(0, "descrizione_analita", True)
            codice_analita = Dw.getStringValue(0, "codice_analita", True)
            riferimento = Dw.getStringValue(0, "riferimento", True)
            atteso_esito = ValidateData.StringToBool(Dw.getStringValue(0, "atteso_esito", True))
            catalogo = Dw.getStringValue(0, "catalogo", True)
            ' ordine comes from getIntegerValue and is converted to Integer before it is stored.
            ordine = CType(Dw.getIntegerValue(0, "ordine"), Integer)
            codice_banca_dati = Dw.getStringValue(0, "codice_banca_dati", True)
            codice_banca_dati_prestazione = Dw.getStringValue(0, "codice_banca_dati_prestazione", True)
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

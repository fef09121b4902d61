''' <summary>
''' Maps one row of tab_valori_normali, keyed by rowguid, onto public fields holding separate
''' minimum, maximum, text and binary values for maschi and femmine. It reads, writes and deletes
''' that row with concatenated SQL. No method here validates input or sets the update stamp. Insert
''' and InsertNet both create a bare row and then reach UpdateNet, and Update only forwards to
''' UpdateNet. A record can be found by key or by lnk_codicebancadati, both through Read and
''' Load_Record. Keys are written as plain Guid text without braces, and every method keeps its
''' status in rc as well as returning it.
''' </summary>
Public Class Record_tab_valori_normali
    Inherits SerializableData
    ''' <summary>
    ''' A VB function's name doubles as its return variable, so assigning Me.shallowCopy to clone
    ''' sets the result. What the copy shares with the original is decided by the base class.
    ''' </summary>
    Function clone(ByVal DB As SQL) As Record_tab_valori_normali
        clone = Me.shallowCopy
    End Function
    ''' <summary>
    ''' Fresh key per instance, replaced by Load_Record. Every statement matches the row on this
    ''' value as plain text without braces.
    ''' </summary>
    Public rowguid As Guid = Guid.NewGuid
    Public lnk_codicebancadati As String = ""
    ''' <summary>
    ''' tipo is a Double and tipo_esito an Integer. UpdateNet writes them with SQLDouble and
    ''' SQLInteger, and Load_Record reads them with getDoubleValue and getIntegerValue, so a type
    ''' change must touch all three places.
    ''' </summary>
    Public tipo As Double = 0
    Public tipo_esito As Integer = 0
    Public metrica As String = ""
    Public minimo_maschi As Double = 0
    Public minimo_femmine As Double = 0
    ''' <summary>
    ''' The op fields are kept and stored as free text beside each numeric bound; no code here
    ''' interprets them.
    ''' </summary>
    Public minimo_op_maschi As String = ""
    Public minimo_op_femmine As String = ""
    Public massimo_maschi As Double = 0
    Public massimo_femmine As Double = 0
    Public massimo_op_maschi As String = ""
    Public massimo_op_femmine As String = ""
    Public valore_normale_testo_maschi As String = ""
    Public valore_normale_testo_femmine As String = ""
    Public valore_binario_true As String = ""
    Public valore_binario_false As String = ""
    ''' <summary>
    ''' Stored as text: UpdateNet converts with BoolToString and Load_Record converts back with
    ''' StringToBool, so those two must remain inverse for a value to survive a round trip.
    ''' </summary>
    Public valore_normale_binario_maschio As Boolean = False
    Public valore_normale_binario_femmine As Boolean = False
    Public codice_eta As String = ""
    ''' <summary>
    ''' No initializers here, so these dates start at DateTime.MinValue and these strings at Nothing
    ''' until Load_Record fills them. Insert writes inserimento_data and inserimento_medico as they
    ''' are.
    ''' </summary>
    Public inserimento_data As DateTime
    Public inserimento_medico As String
    Public aggiornamento_data As DateTime
    Public aggiornamento_medico As String
    Public ultima_sincronizzazione As DateTime
    ''' <summary>
    ''' Status of the last call, left out of XML serialization and "NF" until something runs.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public rc As String = "NF"

    ''' <summary>
    ''' No blank or duplicate check and no default for inserimento_medico. The bare insert carries
    ''' only key and insertion data, and Update then writes every other column.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        Dim objDw As myDataView = Nothing
        Dim strSQL As String
        strSQL = "INSERT tab_valori_normali " & _
                   "(rowguid,inserimento_data,inserimento_medico) " & _
                   "VALUES('" & _
                   rowguid.ToString & "'," & _
                   ValidateData.SQLDateTime(inserimento_data) & "," & _
                   ValidateData.SQLString(inserimento_medico) & ")"

        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return (rc)
        Else
            ' Update adds nothing of its own here, so this path writes the same columns as
            ' InsertNet.
            rc = Update(DB)
            Return (rc)
        End If
    End Function
    Public Function InsertNet(ByRef DB As SQL) As String

        Dim strSQL As String
        strSQL = "INSERT tab_valori_normali " & _
                   "(rowguid,inserimento_data,inserimento_medico) " & _
                   "VALUES('" & _
                   rowguid.ToString & "'," & _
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
    ''' Forwards straight to UpdateNet. aggiornamento_data and aggiornamento_medico are neither
    ''' stamped here nor written there.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        Dim objDw As myDataView = Nothing
        rc = UpdateNet(DB)
        Return rc

    End Function
    ''' <summary>
    ''' Writes every value column for the row with this rowguid. Neither the inserimento nor the
    ''' aggiornamento columns are set, so they keep whatever the database holds. The status is
    ''' execCommand_SQL's as is.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String
        Dim strSQL As String
        strSQL = "UPDATE tab_valori_normali" & _
          " set lnk_codicebancadati = " & ValidateData.SQLString(lnk_codicebancadati) & _
          ",tipo = " & ValidateData.SQLDouble(tipo) & _
          ",tipo_esito = " & ValidateData.SQLInteger(tipo_esito) & _
          ",metrica = " & ValidateData.SQLString(metrica) & _
          ",minimo_maschi = " & ValidateData.SQLDouble(minimo_maschi) & _
          ",minimo_femmine = " & ValidateData.SQLDouble(minimo_femmine) & _
          ",minimo_op_maschi = " & ValidateData.SQLString(minimo_op_maschi) & _
          ",minimo_op_femmine = " & ValidateData.SQLString(minimo_op_femmine) & _
          ",massimo_maschi = " & ValidateData.SQLDouble(massimo_maschi) & _
          ",massimo_femmine = " & ValidateData.SQLDouble(massimo_femmine) & _
          ",massimo_op_maschi = " & ValidateData.SQLString(massimo_op_maschi) & _
          ",massimo_op_femmine = " & ValidateData.SQLString(massimo_op_femmine) & _
          ",valore_normale_testo_maschi = " & ValidateData.SQLString(valore_normale_testo_maschi) & _
          ",valore_normale_testo_femmine = " & ValidateData.SQLString(valore_normale_testo_femmine) & _
          ",valore_binario_true = " & ValidateData.SQLString(valore_binario_true) & _
          ",valore_binario_false = " & ValidateData.SQLString(valore_binario_false) & _
          ",valore_normale_binario_maschio = " & ValidateData.SQLString(ValidateData.BoolToString(valore_normale_binario_maschio)) & _
          ",valore_normale_binario_femmine = " & ValidateData.SQLString(ValidateData.BoolToString(valore_normale_binario_femmine)) & _
          ",codice_eta = " & ValidateData.SQLString(codice_eta) & _
          " WHERE rowguid = '" & rowguid.ToString & "'"
        rc = DB.execCommand_SQL(strSQL)

        Return rc
    End Function
    ''' <summary>
    ''' tipo_canc defaults to "AUT" and goes into tipo_cancellazione of the log row. The log time is
    ''' Now, and the user is aggiornamento_medico as last loaded or set, since this Delete does not
    ''' restamp it.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String

        Dim strSQL As String
        strSQL = "DELETE FROM tab_valori_normali " & _
            " WHERE rowguid = '" & rowguid.ToString & "'"
        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            ' Logged only after the delete succeeds. If this insert fails, the row is already
            ' removed and its error is returned.
            strSQL = "INSERT seltaren_cancellazioni" & _
               " (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" & _
               " VALUES(" & ValidateData.SQLString("tab_valori_normali") & "," & _
               ValidateData.SQLGuid(rowguid) & "," & _
               ValidateData.SQLDateTime(Now) & "," & _
               ValidateData.SQLString(aggiornamento_medico) & "," & _
               ValidateData.SQLString(tipo_canc) & ")"
            rc = DB.execCommand_SQL(strSQL)
            Return rc
        End If

    End Function
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String

        Dim strSQL As String

        strSQL = "SELECT * FROM tab_valori_normali WHERE rowguid = '" & _rowguid.ToString & "'"
        ' Read's status is returned as is: "OK", "NF" or the query's error.
        rc = Read(strSQL, DB)
        If rc <> "OK" Then
            Return rc
        Else
            Return (rc)
        End If
    End Function
  
    ''' <summary>
    ''' Filters on lnk_codicebancadati, with the value quoted by SQLString. If several rows match,
    ''' Load_Record keeps only the first. With no ORDER BY, which row comes first is up to the
    ''' database.
    ''' </summary>
    Public Function ReadByCodiceBancaDati(ByVal codiceBD As String, ByRef DB As SQL) As String
        Dim strSQL As String

        strSQL = "SELECT * FROM tab_valori_normali " & _
                 "WHERE lnk_codicebancadati = " & ValidateData.SQLString(codiceBD)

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
        rc = DB.getViewLocal(strSQL, "tab_valori_normali", objDw)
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
    ''' Fills the fields from row 0 only, reading the two binary flags back through StringToBool. An
    ''' empty view returns "NF" and changes nothing.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then
            ' Assigned straight from the column value, so that column must hold a Guid.
            rowguid = Dw(0).Item("rowguid")
            lnk_codicebancadati = Dw.getStringValue(0, "lnk_codicebancadati", True)
            tipo = Dw.getDoubleValue(0, "tipo")
            tipo_esito = Dw.getIntegerValue(0, "tipo_esito")
            metrica = Dw.getStringValue(0, "metrica", True)
            minimo_maschi = Dw.getDoubleValue(0, "minimo_maschi")
            minimo_femmine = Dw.getDoubleValue(0, "minimo_femmine")
            minimo_op_maschi = Dw.getStringValue(0, "minimo_op_maschi", True)
            minimo_op_femmine = Dw.getStringValue(0, "minimo_op_femmine", True)
            massimo_maschi = Dw.getDoubleValue(0, "massimo_maschi")
            massimo_femmine = Dw.getDoubleValue(0, "massimo_femmine")
            massimo_op_maschi = Dw.getStringValue(0, "massimo_op_maschi", True)
            massimo_op_femmine = Dw.getStringValue(0, "massimo_op_femmine", True)
            valore_normale_testo_maschi = Dw.getStringValue(0, "valore_normale_testo_maschi", True)
            valore_normale_testo_femmine = Dw.getStringValue(0, "valore_normale_testo_femmine", True)
            valore_binario_true = Dw.getStringValue(0, "valore_binario_true", True)
            valore_binario_false = Dw.getStringValue(0, "valore_binario_false", True)
            valore_normale_binario_maschio = ValidateData.StringToBool(Dw.getStringValue(0, "valore_normale_binario_maschio", True))
            valore_normale_binario_femmine = ValidateData.StringToBool(Dw.getStringValue(0, "valore_normale_binario_femmine", True))
            codice_eta = Dw.getStringValue(0, "codice_eta", True)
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

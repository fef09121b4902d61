''' <summary>
''' Address-book entry stored in table seltaren_rubrica. When DB.Archivio_Rete is not empty, the fields
''' listed in code() are stored encoded, while the object holds them in clear text between calls.
''' </summary>
Public Class Record_Rubrica
    Inherits SerializableData
    Implements INetRecord
    ''' <summary>
    ''' The one Security instance that code and decode use for every encoded field. clone copies
    ''' this reference, so a cloned record shares it with the original.
    ''' </summary>
    Dim mySec As New Security
    Public Const TableName As String = "seltaren_rubrica"
    ''' <summary>
    ''' Key of the row. Update, Delete and Read all find the row by this guid, written as a quoted
    ''' string inside braces.
    ''' </summary>
    Public Property rowguid() As System.Guid Implements INetRecord.rowguid
    Public Property cognome() As String
    Public Property nome() As String
    Public Property posizione() As String
    Public Property societa() As String

    Public Property abitazione_indirizzo() As String
    Public Property abitazione_comune() As String
    Public Property abitazione_cap() As String
    Public Property abitazione_provincia() As String
    Public Property abitazione_posta_elettronica() As String

    Public Property ufficio_indirizzo() As String
    Public Property ufficio_comune() As String
    Public Property ufficio_cap() As String
    Public Property ufficio_provincia() As String
    Public Property ufficio_posta_elettronica() As String

    Public Property telefono_abitazione() As String
    Public Property telefono_ufficio() As String
    Public Property telefono_cellulare() As String
    Public Property telefono_fax() As String
    Public Property indirizzo_web() As String

    Public Property note() As String
    ''' <summary>
    ''' cognome, nome and categorie are not passed through code or decode, so these columns always
    ''' hold clear text, even when DB.Archivio_Rete is set.
    ''' </summary>
    Public Property categorie() As String

    Public Property inserimento_data() As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico() As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data() As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico() As String Implements INetRecord.aggiornamento_medico
    ''' <summary>
    ''' In network mode UpdateNet writes the current time to this column but does not change this
    ''' property. Only the constructor and Load_Record set it.
    ''' </summary>
    Public Property ultima_sincronizzazione() As DateTime Implements INetRecord.ultima_sincronizzazione

    ''' <summary>
    ''' Implements INetRecord.TableName through a per-instance copy of the TableName constant. Code
    ''' that works through the interface gets the same table name as code that uses the constant.
    ''' </summary>
    Private ReadOnly Property myTableName() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    Dim _myTableName As String = TableName
    ''' <summary>
    ''' A new record has a fresh guid and empty text fields, except categorie, which is "Vari". Both
    ''' timestamps are the moment of creation, and rc is "NF", so the record reports not found until
    ''' it is read or saved.
    ''' </summary>
    Sub New()
        rowguid = System.Guid.NewGuid
        cognome = ""
        nome = ""
        posizione = ""
        societa = ""
        abitazione_indirizzo = ""
        abitazione_comune = ""
        abitazione_cap = ""
        abitazione_provincia = ""
        abitazione_posta_elettronica = ""

        ufficio_indirizzo = ""
        ufficio_comune = ""
        ufficio_cap = ""
        ufficio_provincia = ""
        ufficio_posta_elettronica = ""

        telefono_abitazione = ""
        telefono_ufficio = ""
        telefono_cellulare = ""
        telefono_fax = ""
        indirizzo_web = ""

        note = ""
        categorie = "Vari"
        inserimento_data = Now
        inserimento_medico = ""
        aggiornamento_data = Now
        aggiornamento_medico = ""
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Replaces each listed field with mySec.code of its current value, in place. A second call
    ''' before decode would encode values that are already encoded, so each call must be paired with
    ''' exactly one decode. UpdateNet and Load_Record keep that pairing.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        posizione = mySec.code(posizione, False)
        societa = mySec.code(societa, False)
        abitazione_indirizzo = mySec.code(abitazione_indirizzo, False)
        abitazione_posta_elettronica = mySec.code(abitazione_posta_elettronica, False)
        abitazione_comune = mySec.code(abitazione_comune, False)
        abitazione_cap = mySec.code(abitazione_cap, False)
        abitazione_provincia = mySec.code(abitazione_provincia, False)


        ufficio_indirizzo = mySec.code(ufficio_indirizzo, False)
        ufficio_posta_elettronica = mySec.code(ufficio_posta_elettronica, False)
        ufficio_comune = mySec.code(ufficio_comune, False)
        ufficio_cap = mySec.code(ufficio_cap, False)
        ufficio_provincia = mySec.code(ufficio_provincia, False)

        telefono_abitazione = mySec.code(telefono_abitazione, False)
        telefono_cellulare = mySec.code(telefono_cellulare, False)
        telefono_fax = mySec.code(telefono_fax, False)
        telefono_ufficio = mySec.code(telefono_ufficio, False)

        indirizzo_web = mySec.code(indirizzo_web, False)

        note = mySec.code(note, False)
    End Sub

    ''' <summary>
    ''' Reverses code over the same 18 fields. Load_Record calls it after reading encoded columns,
    ''' and UpdateNet calls it after building its SQL, so the object holds clear text between calls.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        posizione = mySec.decode(posizione, False)
        societa = mySec.decode(societa, False)
        abitazione_indirizzo = mySec.decode(abitazione_indirizzo, False)
        abitazione_posta_elettronica = mySec.decode(abitazione_posta_elettronica, False)
        abitazione_comune = mySec.decode(abitazione_comune, False)
        abitazione_cap = mySec.decode(abitazione_cap, False)
        abitazione_provincia = mySec.decode(abitazione_provincia, False)

        ufficio_indirizzo = mySec.decode(ufficio_indirizzo, False)
        ufficio_posta_elettronica = mySec.decode(ufficio_posta_elettronica, False)
        ufficio_comune = mySec.decode(ufficio_comune, False)
        ufficio_cap = mySec.decode(ufficio_cap, False)
        ufficio_provincia = mySec.decode(ufficio_provincia, False)


        telefono_abitazione = mySec.decode(telefono_abitazione, False)
        telefono_cellulare = mySec.decode(telefono_cellulare, False)
        telefono_fax = mySec.decode(telefono_fax, False)
        telefono_ufficio = mySec.decode(telefono_ufficio, False)

        indirizzo_web = mySec.decode(indirizzo_web, False)

        note = mySec.decode(note, False)
    End Sub

    ''' <summary>
    ''' Inserts in two steps. The first INSERT writes only the key and the creation stamp, then
    ''' Update writes every other column. An empty inserimento_medico is first filled with the
    ''' current user's code.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Dim strSQL As String = "INSERT seltaren_rubrica (" & _
            "rowguid,inserimento_data,inserimento_medico" & _
            ") VALUES(" & _
            "'{" & rowguid.ToString & "}'," & _
            ValidateData.SQLDateTime(inserimento_data) & "," & _
            ValidateData.SQLString(inserimento_medico, 0, True) & "" & _
            ")"
        rc = DB.ExecCommand(strSQL)
        ' If the first INSERT fails, its status is returned at once. No UPDATE runs and nothing
        ' goes to the insert log.
        If rc <> "OK" Then
            Return rc
        End If
        ' Update sets aggiornamento_data and aggiornamento_medico before it writes. The insert log
        ' then records the INSERT text together with the status of the following UPDATE, not the
        ' INSERT's own status.
        rc = Update(DB, loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Same two-step insert as Insert, with two differences. inserimento_medico is written as
    ''' given, even when empty. The second step calls UpdateNet directly, so the aggiornamento
    ''' fields keep their current values instead of being stamped with the current time and user.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String = "INSERT seltaren_rubrica (" & _
            "rowguid,inserimento_data,inserimento_medico" & _
            ") VALUES(" & _
            "'{" & rowguid.ToString & "}'," & _
            ValidateData.SQLDateTime(inserimento_data) & "," & _
            ValidateData.SQLString(inserimento_medico, 0, True) & "" & _
            ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If
        rc = UpdateNet(DB, False, loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Stamps the update time and the current user, then runs UpdateNet with return_script False,
    ''' so the statement is executed and not returned.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Date.Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function

    ''' <summary>
    ''' Builds a single UPDATE that writes every column from the current properties and always sets
    ''' token_postazione to an empty string. In network mode it first encodes the fields, so the SQL
    ''' carries encoded values, and it adds ultima_sincronizzazione set to now. It decodes again on
    ''' both ways out.
    ''' </summary>
    Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim upd_network As String = ""


        If DB.Archivio_Rete <> "" Then
            code()
            upd_network = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Date.Now)
        End If
        Dim strSQL As String = "UPDATE seltaren_rubrica set " & _
        "cognome = " & ValidateData.SQLString(cognome, 0, True) & "," & _
        "nome = " & ValidateData.SQLString(nome, 0, True) & "," & _
        "posizione = " & ValidateData.SQLString(posizione, 0, True) & "," & _
        "societa = " & ValidateData.SQLString(societa, 0, True) & "," & _
        "abitazione_comune = " & ValidateData.SQLString(abitazione_comune, 0, True) & "," & _
        "abitazione_posta_elettronica = " & ValidateData.SQLString(abitazione_posta_elettronica, 0, True) & "," & _
        "abitazione_provincia = " & ValidateData.SQLString(abitazione_provincia, 0, True) & "," & _
        "abitazione_cap = " & ValidateData.SQLString(abitazione_cap, 0, True) & "," & _
        "abitazione_indirizzo = " & ValidateData.SQLString(abitazione_indirizzo, 0, True) & "," & _
        "ufficio_comune = " & ValidateData.SQLString(ufficio_comune, 0, True) & "," & _
        "ufficio_posta_elettronica = " & ValidateData.SQLString(ufficio_posta_elettronica, 0, True) & "," & _
        "ufficio_provincia = " & ValidateData.SQLString(ufficio_provincia, 0, True) & "," & _
        "ufficio_cap = " & ValidateData.SQLString(ufficio_cap, 0, True) & "," & _
        "ufficio_indirizzo = " & ValidateData.SQLString(ufficio_indirizzo, 0, True) & "," & _
        "telefono_abitazione = " & ValidateData.SQLString(telefono_abitazione, 0, True) & "," & _
        "telefono_ufficio = " & ValidateData.SQLString(telefono_ufficio, 0, True) & "," & _
        "telefono_cellulare = " & ValidateData.SQLString(telefono_cellulare, 0, True) & "," & _
        "telefono_fax = " & ValidateData.SQLString(telefono_fax, 0, True) & "," & _
        "indirizzo_web = " & ValidateData.SQLString(indirizzo_web, 0, True) & "," & _
        "note = " & ValidateData.SQLString(note, 0, True) & "," & _
        "categorie = " & ValidateData.SQLString(categorie, 0, True) & "," & _
        "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," & _
        "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," & _
        "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & _
        "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
        "token_postazione = ''" & upd_network & " " & _
        "WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' When return_script is True, the statement is neither executed nor logged. It is returned
        ' with a trailing semicolon, and rc keeps its previous value.
        If return_script = True Then
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            Return strSQL & ";"
        End If
        ' decode runs whether or not ExecCommand reported "OK", so the object returns to clear
        ' text even after a failed write.
        rc = DB.ExecCommand(strSQL)
        If DB.Archivio_Rete <> "" Then
            decode()
        End If
        ' The log gets the executed SQL text, which holds the encoded values in network mode, and
        ' is stamped with aggiornamento_data.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Copies row riga of the view into the properties; riga defaults to the first row. If the view
    ''' is empty, the fields stay unchanged and "KO" is returned. The only check is Count &gt; 0, so
    ''' the caller must pass a riga that exists.
    ''' </summary>
    Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            ' rowguid is taken as the raw column value. The text and date columns go through the
            ' view's typed getters.
            rowguid = Dw.Item(riga).Item("rowguid")
            cognome = Dw.getStringValue(riga, "cognome", True)
            nome = Dw.getStringValue(riga, "nome", True)
            posizione = Dw.getStringValue(riga, "posizione", True)
            societa = Dw.getStringValue(riga, "societa", True)

            abitazione_comune = Dw.getStringValue(riga, "abitazione_comune", True)
            abitazione_posta_elettronica = Dw.getStringValue(riga, "abitazione_posta_elettronica", True)
            abitazione_provincia = Dw.getStringValue(riga, "abitazione_provincia", True)
            abitazione_cap = Dw.getStringValue(riga, "abitazione_cap", True)
            abitazione_indirizzo = Dw.getStringValue(riga, "abitazione_indirizzo", True)

            ufficio_comune = Dw.getStringValue(riga, "ufficio_comune", True)
            ufficio_posta_elettronica = Dw.getStringValue(riga, "ufficio_posta_elettronica", True)
            ufficio_provincia = Dw.getStringValue(riga, "ufficio_provincia", True)
            ufficio_cap = Dw.getStringValue(riga, "ufficio_cap", True)
            ufficio_indirizzo = Dw.getStringValue(riga, "ufficio_indirizzo", True)

            telefono_abitazione = Dw.getStringValue(riga, "telefono_abitazione", True)
            telefono_ufficio = Dw.getStringValue(riga, "telefono_ufficio", True)
            telefono_cellulare = Dw.getStringValue(riga, "telefono_cellulare", True)
            telefono_fax = Dw.getStringValue(riga, "telefono_fax", True)
            indirizzo_web = Dw.getStringValue(riga, "indirizzo_web", True)

            note = Dw.getStringValue(riga, "note", True)
            categorie = Dw.getStringValue(riga, "categorie", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            ' Stored columns are encoded in network mode, so decoding here gives callers clear
            ' text, matching what UpdateNet expects before it encodes again.
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            rc = "OK"
        Else
            rc = "KO"
        End If
        Return rc
    End Function

    Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        rc = Read(_rowguid, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Returns three kinds of result. A failure from getView comes back unchanged. A query with no
    ''' rows gives "NF". A found row gives Load_Record's status, which is "OK" because the view is
    ''' not empty.
    ''' </summary>
    Function Read(ByVal codiceAssistito As Guid, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        ' The guid is upper-cased and wrapped in braces inside the quoted literal, the same form
        ' Insert and UpdateNet write.
        Dim strSQL As String = "SELECT * FROM seltaren_rubrica WHERE rowguid = '{" & codiceAssistito.ToString.ToUpper & "}'"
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
    ''' Interface overload. It forwards to the three-argument Delete with logging on.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        ' These stamps are not saved to the deleted row. They supply the time and user for the
        ' seltaren_cancellazioni record.
        aggiornamento_data = Date.Now
        ' These values do not reach the deleted row. They feed the log call and the insert below.
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSql As String = "DELETE FROM seltaren_rubrica  WHERE rowguid = '{" + rowguid.ToString + "}'"
        rc = DB.ExecCommand(strSql)
        ' The delete is logged before its status is checked, so failed deletes are logged as well.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSql, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        End If
        ' A record in seltaren_cancellazioni is written only after a successful delete. The method's
        ' result is the status of this insert.
        strSql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & _
            ValidateData.SQLString(TableName, 0, True) & "," & _
            ValidateData.SQLGuid(rowguid) & "," & _
            ValidateData.SQLDateTime(aggiornamento_data) & "," & _
            ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
            ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strSql)
        Return rc
    End Function

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy. Reassigning a property on the copy leaves the original
    ''' unchanged, but both objects use the same Security instance.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return MemberwiseClone()
    End Function

#Region "proprietà accessorie"
    ''' <summary>
    ''' Holds the status of the last operation on this record. XmlIgnore keeps it out of the
    ''' serialized XML.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property rc() As String Implements INetRecord.rc

    ''' <summary>
    ''' Interface entry point. It inserts with logging on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface entry point. It executes the update instead of returning the script, with logging
    ''' on.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
#End Region
End Class

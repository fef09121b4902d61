' Maps one row of the seltaren_pdta_documenti table onto an object and reads, inserts, updates and
' deletes that row through the SQL helper. Insert adds a minimal row holding only rowguid and the
' insertion audit values, then Update or UpdateNet writes every other column onto it. Reading goes
' from ReadByGuid through Read to Load_Record, which copies the columns of one row into the
' properties. Every operation leaves its status code in rc, and a successful Delete also records
' the removed row in seltaren_cancellazioni.
Imports ELBERIA.ValidateData
Public Class Record_PDTA_Documenti
    Inherits ELBERIA.SerializableData
    Implements ELBERIA.INetRecord

#Region "Fields"
    ''' <summary>
    ''' Row key: each UPDATE, DELETE and SELECT here filters on this value.
    ''' </summary>
    Dim _rowguid As Guid
    Dim _codice As Guid
    Dim _letto As String
    Dim _medico As String
    ''' <summary>
    ''' Stored in column data_aggiornamento_pdta, which is separate from the aggiornamento_data
    ''' audit column.
    ''' </summary>
    Dim _data_aggiornamento As Date
    Dim _paziente As String
    ''' <summary>
    ''' Kept as text. UpdateNet writes it with SQLString, so no date conversion happens on the way
    ''' to the database.
    ''' </summary>
    Dim _data_nascita As String
    Dim _versione As String
    Dim _dbID As String
    Dim _data_visita As String
    Dim _data_esito As String
    Dim _data_scarico As String
    Dim _documento As String
    Dim _inserimento_data As Date
    Dim _inserimento_medico As String
    Dim _aggiornamento_data As Date
    Dim _aggiornamento_medico As String
    ''' <summary>
    ''' UpdateNet never writes this value back; the column changes only through its add_sql clause,
    ''' and that clause uses Now.
    ''' </summary>
    Dim _ultima_sincronizzazione As Date
    ''' <summary>
    ''' UpdateNet writes an empty string to this column whatever this field holds, and Load_Record
    ''' does not read it.
    ''' </summary>
    Dim _token_postazione As String

#End Region
#Region "Properties"

    Public Property rowguid() As Guid Implements INetRecord.rowguid
        Get
            Return Me._rowguid
        End Get
        Set(ByVal Value As Guid)
            Me._rowguid = Value
        End Set
    End Property
    Public Property codice() As Guid
        Get
            Return Me._codice
        End Get
        Set(ByVal Value As Guid)
            Me._codice = Value
        End Set
    End Property
    Public Property letto() As String
        Get
            Return Me._letto
        End Get
        Set(ByVal Value As String)
            Me._letto = Value
        End Set
    End Property
    Public Property medico() As String
        Get
            Return Me._medico
        End Get
        Set(ByVal Value As String)
            Me._medico = Value
        End Set
    End Property
    Public Property data_aggiornamento() As Date
        Get
            Return Me._data_aggiornamento
        End Get
        Set(ByVal Value As Date)
            Me._data_aggiornamento = Value
        End Set
    End Property
    Public Property paziente() As String
        Get
            Return Me._paziente
        End Get
        Set(ByVal Value As String)
            Me._paziente = Value
        End Set
    End Property
    Public Property data_nascita() As String
        Get
            Return Me._data_nascita
        End Get
        Set(ByVal Value As String)
            Me._data_nascita = Value
        End Set
    End Property
    Public Property versione() As String
        Get
            Return Me._versione
        End Get
        Set(ByVal Value As String)
            Me._versione = Value
        End Set
    End Property
    Public Property dbID() As String
        Get
            Return Me._dbID
        End Get
        Set(ByVal Value As String)
            Me._dbID = Value
        End Set
    End Property
    Public Property data_visita() As String
        Get
            Return Me._data_visita
        End Get
        Set(ByVal Value As String)
            Me._data_visita = Value
        End Set
    End Property
    Public Property data_esito() As String
        Get
            Return Me._data_esito
        End Get
        Set(ByVal Value As String)
            Me._data_esito = Value
        End Set
    End Property
    Public Property data_scarico() As String
        Get
            Return Me._data_scarico
        End Get
        Set(ByVal Value As String)
            Me._data_scarico = Value
        End Set
    End Property
    Public Property documento() As String
        Get
            Return Me._documento
        End Get
        Set(ByVal Value As String)
            Me._documento = Value
        End Set
    End Property
    Public Property inserimento_data() As Date Implements INetRecord.inserimento_data
        Get
            Return Me._inserimento_data
        End Get
        Set(ByVal Value As Date)
            Me._inserimento_data = Value
        End Set
    End Property
    Public Property inserimento_medico() As String Implements INetRecord.inserimento_medico
        Get
            Return Me._inserimento_medico
        End Get
        Set(ByVal Value As String)
            Me._inserimento_medico = Value
        End Set
    End Property
    Public Property aggiornamento_data() As Date Implements INetRecord.aggiornamento_data
        Get
            Return Me._aggiornamento_data
        End Get
        Set(ByVal Value As Date)
            Me._aggiornamento_data = Value
        End Set
    End Property
    Public Property aggiornamento_medico() As String Implements INetRecord.aggiornamento_medico
        Get
            Return Me._aggiornamento_medico
        End Get
        Set(ByVal Value As String)
            Me._aggiornamento_medico = Value
        End Set
    End Property
    Public Property ultima_sincronizzazione() As Date Implements INetRecord.ultima_sincronizzazione
        Get
            Return Me._ultima_sincronizzazione
        End Get
        Set(ByVal Value As Date)
            Me._ultima_sincronizzazione = Value
        End Set
    End Property
    Public Property token_postazione() As String
        Get
            Return Me._token_postazione
        End Get
        Set(ByVal Value As String)
            Me._token_postazione = Value
        End Set
    End Property

#End Region
#Region "Encode - Decode"
    Public Sub code() Implements INetRecord.code
    End Sub
    Public Sub decode() Implements INetRecord.decode
    End Sub
    ''' <summary>
    ''' The interface gets the table name from the instance field that the constructor copies from
    ''' the TableName constant.
    ''' </summary>
    Private ReadOnly Property INetRecord_TableName() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
#End Region
#Region "New"
    ''' <summary>
    ''' Sets defaults for a record that has not been loaded yet. rc = "NF" means not found until a
    ''' Read or Load_Record succeeds.
    ''' </summary>
    Public Sub New()
        _myTableName = TableName
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ' Day and month are both 01, so the parsed date is the same under any culture's day/month
        ' order.
        ultima_sincronizzazione = CDate("01/01/1800")
        rc = "NF"
    End Sub
    ''' <summary>
    ''' Shadows hides any TableName member inherited from SerializableData, so code using this class
    ''' gets this table.
    ''' </summary>
    Public Shadows Const TableName As String = "seltaren_pdta_documenti"
    Dim _myTableName As String
    ''' <summary>
    ''' Status of the last database operation: "OK", "NF", or whatever DB.ExecCommand or DB.getView
    ''' returns. It is left out of XML serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> Public Property rc() As String Implements INetRecord.rc
#End Region

#Region "Insert"
    ''' <summary>
    ''' Adds a new local record in two steps: an INSERT with the key and insertion audit values,
    ''' then Update for all other columns. The insert log gets the INSERT text but the rc from
    ''' Update, so a failed second step is still logged.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        ' A caller-supplied author is kept. The current user is used only when none was given.
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If

        ' The key is derived from versione and dbID, so both must be set before Insert. Any
        ' rowguid set earlier is overwritten.
        rowguid = SQL.vguid(versione + dbID)

        Dim cmd As String

        'CREAZIONE RIGA
        cmd = "INSERT seltaren_pdta_documenti (rowguid,inserimento_data,inserimento_medico) VALUES " +
              "('{" + rowguid.ToString() + "}'," +
             ValidateData.SQLDateTime(inserimento_data) + "," +
             ValidateData.SQLString(inserimento_medico, , True) + ")"

        rc = DB.ExecCommand(cmd)
        ' If the first INSERT fails, no UPDATE runs and nothing is logged.
        If rc <> "OK" Then
            Return rc
        End If

        rc = Update(DB, loggable)

        log_line.scrivi_log(inserimento_data, TableName, rowguid, cmd, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Inserts a record that already carries its key and audit values. Unlike Insert, it keeps
    ''' rowguid and inserimento_medico as they are and calls UpdateNet directly, so
    ''' aggiornamento_data and aggiornamento_medico are not restamped.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String


        Dim cmd As String

        'CREAZIONE RIGA
        cmd = "INSERT seltaren_pdta_documenti (rowguid,inserimento_data,inserimento_medico) VALUES " +
              "('{" + rowguid.ToString() + "}'," +
             ValidateData.SQLDateTime(inserimento_data) + "," +
             ValidateData.SQLString(inserimento_medico, , True) + ")"

        rc = DB.ExecCommand(cmd)
        If rc <> "OK" Then
            Return rc
        End If

        rc = UpdateNet(DB, False, loggable)

        log_line.scrivi_log(inserimento_data, TableName, rowguid, cmd, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function


#End Region
#Region "Update"
    ''' <summary>
    ''' Local edit: stamps the current time and user into the update audit fields, then writes every
    ''' column through UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' Builds an UPDATE that overwrites every mapped column of the row with the given rowguid. With
    ''' return_script = True it only returns the statement plus ";" for the caller to batch, and
    ''' nothing is run or logged.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String

        Dim cmd As String
        Dim add_sql As String = ""

        'SE CONNESSO IN RETE AGGIORNA LA DATA DI SINCRONIZZAZIONE
        If DB.Archivio_Rete <> "" Then
            add_sql = ",ultima_sincronizzazione = " + ValidateData.SQLDateTime(Now)
        End If

        cmd = "UPDATE seltaren_pdta_documenti set " +
              "codice = '" & codice.ToString() & "'," +
          "letto = " + ValidateData.SQLString(letto, , True) + "," +
          "medico = " + ValidateData.SQLString(medico, , True) + "," +
          "data_aggiornamento_pdta = " + ValidateData.SQLDate(data_aggiornamento) + "," +
          "paziente = " + ValidateData.SQLString(paziente, , True) + "," +
          "data_nascita = " + ValidateData.SQLString(data_nascita, , True) + "," +
          "versione = " + ValidateData.SQLString(versione, , True) + "," +
          "dbID = " + ValidateData.SQLString(dbID, , True) + "," +
          "data_visita = " + ValidateData.SQLString(data_visita, , True) + "," +
          "data_esito = " + ValidateData.SQLString(data_esito, , True) + "," +
          "data_scarico = " + ValidateData.SQLString(data_scarico, , True) + "," +
          "documento = " + ValidateData.SQLString(documento, , True) +
             ",inserimento_data = " + ValidateData.SQLDateTime(inserimento_data) +
             ",inserimento_medico = " + ValidateData.SQLString(inserimento_medico, , True) +
             ",aggiornamento_data = " + ValidateData.SQLDateTime(aggiornamento_data) +
             ",aggiornamento_medico = " + ValidateData.SQLString(aggiornamento_medico, , True) +
             ",token_postazione = '' " + add_sql +
              "WHERE rowguid = '{" + rowguid.ToString() + "}'"

        If (return_script = True) Then
            Return cmd & ";"
        End If

        ' The update log gets this result whatever it is, including failures.
        rc = DB.ExecCommand(cmd)
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, cmd, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function
#End Region
#Region "Delete"
    ''' <summary>
    ''' Interface entry point: forwards to the overload below with logging on. When no type is
    ''' given, the deletion type defaults to "AUT".
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' Deletes the row, then records the deletion in seltaren_cancellazioni with the table name,
    ''' key, time, user and tipo_canc. The audit fields are stamped first so that the log and that
    ''' record carry the current time and user. The value returned is the result of the second
    ''' INSERT.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim cmd As String

        'CANCELLAZIONE RIGA
        cmd = "DELETE FROM seltaren_pdta_documenti  WHERE rowguid = '{" + rowguid.ToString() + "}'"

        rc = DB.ExecCommand(cmd)
        ' Logged before the result is checked, so failed deletes are logged as well.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, cmd, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)

        ' When the DELETE fails, no record is added to seltaren_cancellazioni.
        If rc <> "OK" Then
            Return rc
        End If

        'INSERISCE LA CANCELLAZIONE IN LOCALE
        cmd = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES " +
              "(" + ValidateData.SQLString(TableName, , True) + "," + ValidateData.SQLGuid(rowguid) + "," +
             ValidateData.SQLDateTime(aggiornamento_data) + "," +
             ValidateData.SQLString(aggiornamento_medico, , True) + "," +
             ValidateData.SQLString(tipo_canc, , True) + ")"
        rc = DB.ExecCommand(cmd)

        Return rc
    End Function
#End Region
#Region "Read"
    ''' <summary>
    ''' The parameter hides the field of the same name. The rowguid property changes only when
    ''' Load_Record finds a row.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String
        strSQL = "SELECT * FROM seltaren_pdta_documenti WHERE rowguid = '{" + _rowguid.ToString() + "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Runs any SELECT through DB.getView and loads only its first row, because Load_Record is
    ''' called with riga left at 0. An empty result gives "NF" and leaves every property unchanged.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String

        Dim myDV As myDataView = Nothing
        rc = DB.getView(myDV, strSQL, TableName)

        If rc <> "OK" Then
            Return rc
        End If

        If myDV.Count > 0 Then
            rc = Load_Record(myDV, DB)
        Else
            rc = "NF"
        End If

        Return rc

    End Function
    ''' <summary>
    ''' Copies row riga of the view into the properties. The guard checks only that the view has
    ''' some rows. Null strings are handled by the getStringValue calls with True, and null dates by
    ''' getDateTimeValue, as the helper defines.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

        If Dw.Count > 0 Then
            rowguid = Dw.getGuidValue(riga, "rowguid")
            ' A null codice column leaves the current value. On a new instance that is Guid.Empty,
            ' but on a reused instance it stays from the previous record.
            If Not IsDBNull(Dw(riga)("codice")) Then codice = CType(Dw(riga)("codice"), Guid)
            letto = Dw.getStringValue(riga, "letto", True)
            medico = Dw.getStringValue(riga, "medico", True)
            data_aggiornamento = Dw.getDateTimeValue(riga, "data_aggiornamento_pdta")
            paziente = Dw.getStringValue(riga, "paziente", True)
            data_nascita = Dw.getStringValue(riga, "data_nascita", True)
            versione = Dw.getStringValue(riga, "versione", True)
            dbID = Dw.getStringValue(riga, "dbID", True)
            data_visita = Dw.getStringValue(riga, "data_visita", True)
            data_esito = Dw.getStringValue(riga, "data_esito", True)
            data_scarico = Dw.getStringValue(riga, "data_scarico", True)
            documento = Dw.getStringValue(riga, "documento", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc

    End Function
#End Region


    ''' <summary>
    ''' Shallow copy. Every field is a Guid, Date or String, so changing a property on the copy does
    ''' not affect the original.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Interface overload: same as InsertNet with logging on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Interface overload: runs the UPDATE (no script returned) with logging on.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function

End Class

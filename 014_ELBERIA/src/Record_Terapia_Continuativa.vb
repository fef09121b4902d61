' Maps one row of seltaren_terapia_continuativa to properties and writes it back as SQL text built
' from them. A new record is written in two steps. Insert or InsertNet adds a row holding only
' rowguid and the insert stamp, then UpdateNet writes every other column onto that row, so the
' UPDATE must follow the INSERT for the row to be complete. Update sets the update stamp to now
' and the current user before it calls UpdateNet, while InsertNet and UpdateNet write the stamps
' already held. ReadByGuid goes through Read to Load_Record. Delete removes the row and, when that
' succeeds, records the removal in seltaren_cancellazioni.
Imports ELBERIA.ValidateData
''' <summary>
''' One continuing drug therapy in seltaren_terapia_continuativa. Every write finds the row by rowguid.
''' rc holds the outcome of the last operation: "OK", "NF" or the text returned by the database
''' layer.
''' </summary>
Public Class Record_Terapia_Continuativa
    Inherits SerializableData
    Implements INetRecord
    Public Const TableName As String = "seltaren_terapia_continuativa"

    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property codice As Guid
    Public Property inizio_terapia As Date
    Public Property fine_terapia As Date
    Public Property avviso_fine As String
    Public Property codice_prodotto As String
    Public Property prodotto As String
    Public Property codice_principio_attivo As String
    Public Property principio_attivo As String
    Public Property codice_atc As String
    Public Property atc As String
    Public Property dosaggio As String
    Public Property nota As String

    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione

    Private mySec As New ELBERIA.Security
    ''' <summary>
    ''' It is private, so it can be reached only through an INetRecord reference, and it returns
    ''' _myTableName, which starts as the TableName constant.
    ''' </summary>
    Private ReadOnly Property TableName_() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    Private _myTableName As String = TableName
    ''' <summary>
    ''' It is left out of XML serialization, so a serialized copy carries no outcome of an earlier
    ''' operation.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc


    'questa routine criptera il campi da rendere non direttamente leggibili
    Public Sub code() Implements INetRecord.code

    End Sub

    'questa routine decripterà i campi criptati
    Public Sub decode() Implements INetRecord.decode

    End Sub

    ''' <summary>
    ''' rowguid is new, so a fresh instance addresses a row that is not yet in the table. Both
    ''' therapy dates start at 1 January 1800 rather than today, avviso_fine starts as "S", and rc
    ''' stays "NF" until an operation sets it.
    ''' </summary>
    Public Sub New() 'inizializzazioni
        rowguid = Guid.NewGuid
        codice_prodotto = ""
        prodotto = ""
        dosaggio = ""
        codice_principio_attivo = ""
        principio_attivo = ""
        inizio_terapia = New Date(1800, 1, 1)
        fine_terapia = New Date(1800, 1, 1)
        avviso_fine = "S"

        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800" ' Now se locale
        rc = "NF"
    End Sub

    ''' <summary>
    ''' inserimento_medico is filled from the database user only when it is empty, so an author set
    ''' beforehand is kept. If the INSERT returns anything but "OK", that text is returned at once
    ''' and no UPDATE or log line follows. Otherwise Update stamps and writes all columns, and its
    ''' result becomes rc.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente

        Dim strsql As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico)" &
                               " VALUES(" &
                               "'{" & rowguid.ToString & "}'" & "," &
                               SQLDateTime(inserimento_data) & "," &
                               SQLString(inserimento_medico) & ")"


        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Update(DB, loggable)
            ' The log gets the text of the INSERT but the rc of the UPDATE that followed it, so a
            ' logged failure here comes from the second statement.
            log_line.scrivi_log(inserimento_data, TableName, rowguid, strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Unlike Insert, this keeps inserimento_medico as held, even when it is empty. It also calls
    ''' UpdateNet directly, so the update stamps are written as they are and are not reset to now
    ''' and the current user.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        Dim strsql As String = "INSERT " & TableName & " (rowguid,inserimento_data,inserimento_medico)" &
                               " VALUES(" &
                               "'{" & rowguid.ToString & "}'" & "," &
                               SQLDateTime(inserimento_data) & "," &
                               SQLString(inserimento_medico) & ")"


        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then
            Return rc
        Else
            rc = UpdateNet(DB, False, loggable)
            log_line.scrivi_log(inserimento_data, TableName, rowguid, strsql, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
            Return rc
        End If
    End Function

    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        rc = UpdateNet(DB, False, loggable)
        Return rc

    End Function

    ''' <summary>
    ''' Writes every data column and both stamp pairs in one UPDATE keyed by rowguid, and always
    ''' clears token_postazione. ultima_sincronizzazione is set to now only when DB.Archivio_Rete is
    ''' not empty; otherwise that column is left as it is. When return_script is True, nothing is
    ''' run or logged and rc is not changed; the statement comes back with a trailing semicolon.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String

        Dim arc As String = ""
        If DB.Archivio_Rete <> "" Then
            arc = ",ultima_sincronizzazione = " + SQLDateTime(Now)
        End If

        Dim strsql As String = "UPDATE " & TableName & " set " &
                               "codice = " + SQLGuid(codice) + "," +
                               "codice_prodotto = " + SQLString(codice_prodotto) + "," +
                               "prodotto = " + SQLString(prodotto) + "," +
                               "codice_principio_attivo = " + SQLString(codice_principio_attivo) + "," +
                               "principio_attivo = " + SQLString(principio_attivo) + "," +
                               "codice_atc = " + SQLString(codice_atc) + "," +
                               "atc = " + SQLString(atc) + "," +
                               "dosaggio = " + SQLString(dosaggio) + "," +
                               "inizio_terapia = " + SQLDateTime(inizio_terapia) + "," +
                               "fine_terapia = " + SQLDateTime(fine_terapia) + "," +
                               "avviso_fine = " + SQLString(avviso_fine) + "," +
                               "nota = " + SQLString(nota) + "," +
                               "inserimento_data = " & SQLDateTime(inserimento_data) + "," +
                               "inserimento_medico = " & SQLString(inserimento_medico) + "," +
                               "aggiornamento_data = " & SQLDateTime(aggiornamento_data) + "," +
                               "aggiornamento_medico = " & SQLString(aggiornamento_medico) + "," +
                               "token_postazione = ''" + arc +
                               " WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script Then
            Return strsql + ";"
        Else
            rc = DB.ExecCommand(strsql)
            log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strsql, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' This is the interface form. It always logs by passing loggable as True.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' The update stamp is set first because the row in seltaren_cancellazioni takes its date and
    ''' author from it. The log line is written whatever the DELETE returns. The register INSERT
    ''' runs only after "OK", and its result replaces rc.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strsql As String = "DELETE FROM " + TableName + "  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strsql)
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strsql, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        Else
            strsql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" &
                          " VALUES(" &
                           SQLString(Me.TableName) + "," &
                           SQLGuid(Me.rowguid) + "," &
                           SQLDateTime(Me.aggiornamento_data) + "," &
                           SQLString(Me.aggiornamento_medico) + "," &
                           SQLString(tipo_canc) + ")"
            rc = DB.ExecCommand(strsql)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Returns "OK" with the properties filled, "NF" when no row matches, or the error text from
    ''' getView. On "NF" the properties keep their earlier values.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid

        Dim strsql As String = "SELECT * FROM " + Me.TableName + " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strsql, DB)
        Return rc


    End Function
    ''' <summary>
    ''' Only row 0 of the view is loaded, so a query that matches several rows fills the record from
    ''' the first one.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String

        Dim Dw As myDataView = Nothing

        rc = DB.getView(Dw, strSQL, Me.TableName)
        If rc <> "OK" Then
            ' messaggio enrore
            Return rc
        End If
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB)
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' riga must be below Dw.Count; the code checks only that the view is not empty. codice keeps
    ''' its current value when the column is NULL, because a Guid property cannot hold DBNull. The
    ''' other columns go through getStringValue and getDateTimeValue rather than direct casts.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            rowguid = Dw(riga).Item("rowguid")

            If Not IsDBNull(Dw(riga).Item("codice")) Then
                codice = Dw(riga).Item("codice")
            End If

            codice_principio_attivo = Dw.getStringValue(riga, "codice_principio_attivo")
            principio_attivo = Dw.getStringValue(riga, "principio_attivo")
            codice_prodotto = Dw.getStringValue(riga, "codice_prodotto")
            prodotto = Dw.getStringValue(riga, "prodotto")
            codice_atc = Dw.getStringValue(riga, "codice_atc")
            atc = Dw.getStringValue(riga, "atc")
            dosaggio = Dw.getStringValue(riga, "dosaggio")

            inizio_terapia = Dw.getDateTimeValue(riga, "inizio_terapia")
            fine_terapia = Dw.getDateTimeValue(riga, "fine_terapia")
            avviso_fine = Dw.getStringValue(riga, "avviso_fine")
            nota = Dw.getStringValue(riga, "nota")

            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the copy shares the same mySec instance.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone

        Return Me.MemberwiseClone

    End Function

    ''' <summary>
    ''' Passes loggable as True, so an insert made through the interface is always logged.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' Passes return_script as False, so the statement is always run, and it is logged with the
    ''' default loggable value.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function

End Class

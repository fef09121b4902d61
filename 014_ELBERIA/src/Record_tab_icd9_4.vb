' Maps one row of table tab_icd9_4, which carries four levels of code (icd_1 to icd_4) plus
' description, note and creation and modification stamps, to a serializable object. The methods
' build SQL strings and run them through the supplied SQL object, returning a status and also
' leaving it in rc: "OK", "NF", or a message. Insert requires a non-blank, unused icd_4, inserts a
' row with just guid and creation data, and completes it through Update, which stamps now and the
' user and then calls UpdateNet. InsertNet and UpdateNet write the fields without validation or
' stamping. ReadByGuid and ReadByICD9 differ only in their WHERE clause and share the private Read
' and Load_Record.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Public Class Record_tab_icd9_4
    Inherits SerializableData

    ' id record
    Public rowguid As Guid = System.Guid.NewGuid
    ' campi dati
    Public descrizione As String = ""
    Public icd_1 As String = ""
    Public icd_2 As String = ""
    Public icd_3 As String = ""
    ''' <summary>
    ''' icd_4 is the deepest code level, the one Insert checks for uniqueness and ReadByICD9
    ''' searches on.
    ''' </summary>
    Public icd_4 As String = ""
    Public nota As String = ""
    ' campi database
    Public aggiornamento_data As DateTime = Now
    ''' <summary>
    ''' Overwritten with the current time and DB.CodiceFiscaleUtente by Update and Delete. UpdateNet
    ''' writes whatever value is present.
    ''' </summary>
    Public aggiornamento_medico As String = ""
    ''' <summary>
    ''' Written only by the INSERT statements; UpdateNet leaves the creation columns alone.
    ''' </summary>
    Public inserimento_data As DateTime = Now
    Public inserimento_medico As String = ""

    ' variabili per ritorno funzione
    <XmlIgnore()> _
    Public rc As String = "NF"

    ' -----------------------------------------------------------------
    ' ----- Gestione della classe lato locale -------------------------
    ' -----------------------------------------------------------------

    Public Function Insert(ByRef DB As SQL) As String
        ' inserisce un nuovo record e lo carica nel DB locale. Ritorna il risultato
        ' operativo in rc. Se ok, l'oggetto contiene anche il dati del record.

        If inserimento_medico = "" Then
            ' Only an empty creator is replaced by the connection's user.
            inserimento_medico = DB.CodiceFiscaleUtente
        End If

        Dim strSQL As String
        Dim Dw As DataView = Nothing
        ' A blank or whitespace-only icd_4 stops the insert before any query runs.
        If Len(icd_4.Trim) > 0 Then
            ' Blankness is judged on the trimmed value, while the query uses icd_4 as given.
            strSQL = "SELECT * FROM tab_icd9_4 WHERE icd_4 = " & SQLString(icd_4, 0, True)
            rc = DB.getViewLocal(strSQL, "tab_icd9_4", Dw)
            ' The lookup's failure text is returned before anything is written.
            If rc <> "OK" Then
                Return rc
            End If
            ' An existing row with this icd_4 stops the insert with the duplicate-key message,
            ' after the view is released.
            If Dw.Count > 0 Then
                Dw.Dispose()
                rc = "Chiave duplicata: il codice icd é già esistente."
                Return rc
            End If
        Else
            rc = "Il codice icd non può essere nullo."
            Return rc
        End If

        ' Only the path where the lookup succeeded with no rows reaches this line, so Dw is set.
        Dw.Dispose()

        ' The first statement creates the row with guid and creation stamp only. Update then fills
        ' the data columns by matching on the same rowguid.
        strSQL = "INSERT tab_icd9_4 " & _
                     "(rowguid,inserimento_data,inserimento_medico) VALUES(" & _
                     "'{" & Me.rowguid.ToString & "}'," & SQLDateTime(Me.inserimento_data) & "," & SQLString(Me.inserimento_medico, 0, True) & ")"

        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then Return rc

        ' If this step fails, the new row remains with only its creation data, and rc holds the
        ' UPDATE result.
        rc = Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Skips the icd_4 check and the creator default, and UpdateNet keeps the object's current
    ''' modification values rather than stamping the present time.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        ' inserisce un nuovo record
        Dim strSQL As String
        strSQL = "INSERT tab_icd9_4 " & _
                     "(rowguid,inserimento_data,inserimento_medico) VALUES(" & _
                     "'{" & Me.rowguid.ToString & "}'," & SQLDateTime(Me.inserimento_data) & "," & SQLString(Me.inserimento_medico, 0, True) & ")"

        rc = DB.execCommand_SQL(strSQL)
        If rc <> "OK" Then Return rc

        rc = UpdateNet(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Sets the modification time and user to now and the current user, then writes through
    ''' UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        ' aggiorna un record. ritorna il risultato operativo in rc.
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB)
        Return rc
    End Function

    ''' <summary>
    ''' All data columns and the modification pair are replaced on the row whose rowguid matches.
    ''' The guid is embedded as its hyphenated text inside braces and quotes.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String
        ' aggiorna un record. ritorna il risultato operativo in rc.
        Dim strSQL As String
        strSQL = "UPDATE tab_icd9_4 set " & _
                "descrizione = " & SQLString(Me.descrizione, 0, True) & "," & _
                "icd_1 = " & SQLString(Me.icd_1, 0, True) & "," & _
                "icd_2 = " & SQLString(Me.icd_2, 0, True) & "," & _
                "icd_3 = " & SQLString(Me.icd_3, 0, True) & "," & _
                "icd_4 = " & SQLString(Me.icd_4, 0, True) & "," & _
                "nota = " & SQLString(Me.nota, 0, True) & "," & _
                "aggiornamento_data = " & SQLDateTime(Me.aggiornamento_data) & "," & _
                "aggiornamento_medico = " & SQLString(Me.aggiornamento_medico, 0, True) & _
                " WHERE rowguid = '{" & Me.rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' Time and user are captured before the delete so the log entry can record them.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL) As String

        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente

        ' cancella un record
        Dim strSQL As String
        strSQL = "DELETE FROM tab_icd9_4 " & _
             " WHERE rowguid = '{" & Me.rowguid.ToString & "}'"
        rc = DB.execCommand_SQL(strSQL)
        ' A failed DELETE returns before the log entry is inserted.
        If rc <> "OK" Then Return rc

        ' The log row lists the table name, the deleted guid, and the time and user of the
        ' deletion. rc then reports this insert, not the delete.
        strSQL = "INSERT seltaren_cancellazioni " & _
                     "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico) VALUES(" & _
                     SQLString("tab_icd9_4", 0, True) & "," & SQLGuid(Me.rowguid) & "," & SQLDateTime(Me.aggiornamento_data) & "," & SQLString(Me.aggiornamento_medico, 0, True) & ")"
        rc = DB.execCommand_SQL(strSQL)

        Return rc
    End Function

    ''' <summary>
    ''' Leaves the fields unchanged when the guid is not found.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, _
                       ByRef DB As SQL) As String

        ' carica un record per chiave
        Dim strSQL As String

        strSQL = "SELECT * FROM tab_icd9_4" & _
        " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Dots are removed before comparing, e.g. "AB.CD" is searched as "ABCD", so only rows stored
    ''' without dots can match. The comparison is made against icd_4 only.
    ''' </summary>
    Public Function ReadByICD9(ByVal icd9 As String, _
                          ByRef DB As SQL) As String

        ' carica un record per icd9
        Dim strSQL As String

        strSQL = "SELECT * FROM tab_icd9_4" & _
        " WHERE icd_4 = " & SQLString(icd9.Replace(".", ""), 0, True)
        rc = Read(strSQL, DB)
        Return rc
    End Function

    '-----------
    ' procedure private
    '---------
    Private Function Read(ByVal strSQL As String, _
                        ByRef DB As SQL) As String

        ' carica un record con una query qualunque
        ' ritorna il risultato operativo in rc. Se ok,
        ' l'oggetto contiene i dati del record letto
        Dim Dw As myDataView = Nothing

        rc = DB.getViewLocal(strSQL, "tab_icd9_4", Dw)
        If rc <> "OK" Then
            Return rc
        End If

        ' No rows gives "NF", otherwise the first row is copied.
        If Dw.Count > 0 Then
            rc = Load_Record(Dw)
            Return rc
        Else
            rc = "NF"
            Return rc
        End If
    End Function


    ''' <summary>
    ''' Copies only row 0 of any view with this table's columns and ignores further rows. An empty
    ''' view returns "NF" without changing any field.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        ' carica un record nell'oggetto
        ' ritorna il messaggio operativo in rc.
        If Dw.Count > 0 Then
            ' The raw column value is assigned directly to the Guid field and must convert to
            ' Guid.
            Me.rowguid = Dw(0)("rowguid")
            Me.descrizione = Dw.getStringValue(0, "descrizione", True)
            Me.icd_1 = Dw.getStringValue(0, "icd_1", True)
            Me.icd_2 = Dw.getStringValue(0, "icd_2", True)
            Me.icd_3 = Dw.getStringValue(0, "icd_3", True)
            Me.icd_4 = Dw.getStringValue(0, "icd_4", True)
            Me.nota = Dw.getStringValue(0, "nota", True)
            Me.aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
            Me.aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico", True)
            Me.inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
            Me.inserimento_medico = Dw.getStringValue(0, "inserimento_medico", True)
            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc
    End Function

End Class

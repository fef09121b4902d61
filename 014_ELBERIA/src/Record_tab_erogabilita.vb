''' <summary>
''' Maps one row of tab_erogabilita, keyed by rowguid, to a record holding a note code, its
''' description, a prescription-visibility flag and audit stamps. Creation takes two statements:
''' Insert or InsertNet adds a row with only the key and the insertion audit columns, then UpdateNet
''' fills the other columns by rowguid. Both lookups build a SELECT and pass it to the private Read,
''' which fetches a view and loads its first row through Load_Record. Every database method stores
''' its outcome in rc and returns it: "OK" on success, "NF" when nothing matched, or any other
''' string passed through from the database layer.
''' </summary>
Public Class Record_tab_erogabilita
    Inherits SerializableData
    ''' <summary>
    ''' The key is generated when the object is built, so a new instance already has it before
    ''' Insert; Load_Record replaces it with the stored one.
    ''' </summary>
    Public rowguid As Guid = Guid.NewGuid()
    Public codice_nota As String = ""
    Public descrizione_nota As String = ""
    Public visualizza_prescrizione As Boolean = True
    Public inserimento_data As Date = Now
    Public inserimento_medico As String
    Public aggiornamento_data As Date
    Public aggiornamento_medico As String
    Public ultima_sincronizzazione As Date
    ''' <summary>
    ''' Kept out of XML serialization; it starts as "NF" until an operation runs.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
   Public rc As String = "NF"

    ''' <summary>
    ''' Only delegates to the inherited shallowCopy; nothing is reset or regenerated here.
    ''' </summary>
    Public Function clone(ByVal DB As SQL) As Record_tab_erogabilita
        Dim c As Record_tab_erogabilita = Me.shallowCopy

        Return c
    End Function


    ''' <summary>
    ''' The INSERT writes only rowguid and the insertion audit columns, and Update then fills the
    ''' rest. No transaction wraps the two statements, so a failing UPDATE leaves a row that has
    ''' only those three columns.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        Dim timeoutview As myDataView = Nothing
        Dim d As String = "INSERT tab_erogabilita (rowguid,inserimento_data,inserimento_medico) VALUES(" _
        & "'" & rowguid.ToString() & "'" _
        & "," & SQLDateTime(inserimento_data) _
           & "," & SQLString(inserimento_medico) _
         & ")"

        rc = DB.execCommand_SQL(d)

        ' Stops before the UPDATE when the row was not created, so the update never targets a
        ' missing key.
        If (rc <> "OK") Then Return rc
        rc = Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Same sequence as Insert, but calls UpdateNet directly.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim d As String = "INSERT tab_erogabilita (rowguid,inserimento_data,inserimento_medico) VALUES(" _
        & "'" & rowguid.ToString() & "'" _
        & "," & SQLDateTime(inserimento_data) _
           & "," & SQLString(inserimento_medico) _
         & ")"

        rc = DB.execCommand_SQL(d)
        If (rc <> "OK") Then Return rc
        rc = UpdateNet(DB)
        Return rc

    End Function
    ''' <summary>
    ''' Writes exactly what UpdateNet writes and stamps nothing itself, so callers must set
    ''' aggiornamento_data and aggiornamento_medico before calling.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        Dim timeoutview As myDataView = Nothing
        rc = UpdateNet(DB)
        Return rc
    End Function
    Public Function UpdateNet(ByRef DB As SQL) As String
        ' visualizza_prescrizione is stored as a string through BoolToString, and Load_Record
        ' turns it back with StringToBool.
        Dim strSQL As String = "UPDATE tab_erogabilita set" _
        & " codice_nota = " & SQLString(codice_nota) _
            & ",descrizione_nota = " & SQLString(descrizione_nota) _
            & ",visualizza_prescrizione = " & SQLString(BoolToString(visualizza_prescrizione)) _
           & ",aggiornamento_data = " & SQLDateTime(aggiornamento_data) _
            & ",aggiornamento_medico = " & SQLString(aggiornamento_medico) _
         & " WHERE rowguid = '" & rowguid.ToString() & "'"
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' The log row is written only after the DELETE returns "OK". It records the current time,
    ''' aggiornamento_medico as the deleting user and tipo_canc, which defaults to "AUT".
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String
        Dim strSQL As String = "DELETE FROM tab_erogabilita " & _
        " WHERE rowguid = '" & rowguid.ToString() & "'"
        rc = DB.execCommand_SQL(strSQL)
        If (rc <> "OK") Then Return rc
        'scrivo nella tabella cancellazioni
        strSQL = "INSERT seltaren_cancellazioni " & _
                 "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" _
        & SQLString("tab_erogabilita") _
        & "," & SQLGuid(rowguid) _
        & "," & SQLDateTime(Now) _
        & "," & SQLString(aggiornamento_medico) _
        & "," & SQLString(tipo_canc) _
        & ")"
        rc = DB.execCommand_SQL(strSQL)
        Return rc
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM tab_erogabilita " _
                               & "WHERE rowguid = '" & _rowguid.ToString() & "'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' When several rows share the code, only the first row of the view is loaded, and the query
    ''' sets no order.
    ''' </summary>
    Public Function ReadByCodiceNota(ByVal codice As String, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM tab_erogabilita " _
                               & "WHERE codice_nota = " & SQLString(codice)
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Any result other than "OK" from getViewLocal is returned unchanged. An empty view gives "NF"
    ''' and leaves every field as it was.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim timeoutview As myDataView = Nothing

        rc = DB.getViewLocal(strSQL, "tab_erogabilita", timeoutview)
        If (rc <> "OK") Then Return rc
        If timeoutview.Count > 0 Then
            rc = Load_Record(timeoutview)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Copies only row 0. rowguid is taken straight from the row item, while the other columns go
    ''' through the typed getters. ultima_sincronizzazione is neither loaded here nor written by any
    ''' statement in this class.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then
            Me.rowguid = Dw.Item(0).Item("rowguid")
            Me.codice_nota = Dw.getStringValue(0, "codice_nota")
            Me.descrizione_nota = Dw.getStringValue(0, "descrizione_nota")
            Me.visualizza_prescrizione = StringToBool(Dw.getStringValue(0, "visualizza_prescrizione"))
            Me.aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
            Me.aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico")
            Me.inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
            Me.inserimento_medico = Dw.getStringValue(0, "inserimento_medico")
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

End Class

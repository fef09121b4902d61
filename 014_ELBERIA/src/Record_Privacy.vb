' Maps one consent row of seltaren_privacy to public fields and writes it back with SQL built by
' string concatenation through validatedata helpers. A new row is made in two steps: Insert or
' InsertNet adds only the key and insertion columns, then Update or UpdateNet sets the other
' columns by rowguid. Update stamps the current user and time before delegating to UpdateNet,
' which alone builds the full UPDATE. Reads go ReadByGuid, Read, Load_Record, filling the fields
' from the first row of the view. When DB.Archivio_Rete is not empty, code runs before writing and
' decode runs after writing or loading.
Option Strict Off
Option Explicit On

''' <summary>
''' Consent row in seltaren_privacy, keyed by rowguid. Each method also stores its outcome in rc: "OK" on
''' success, "NF" when no row is found, otherwise what the database layer returned.
''' </summary>
Public Class Record_Privacy
    Inherits SerializableData

    Public rowguid As System.Guid
    Public codice As System.Guid
    Public concedi As String
    Public nega As String
    Public abilitati As String
    Public preclusi As String
    Public inserimento_data As Date
    Public inserimento_medico As String
    Public aggiornamento_data As Date
    Public aggiornamento_medico As String
    Public ultima_sincronizzazione As Date
    Private mySec As New Security


    <Xml.Serialization.XmlIgnoreAttribute()> Public rc As String
    Public Sub code()

    End Sub

    Public Sub decode()

    End Sub


    ''' <summary>
    ''' Gives a new object a fresh rowguid, concedi "S", nega "N", empty strings, both audit times
    ''' at Now, ultima_sincronizzazione at a fixed early date literal, and rc "NF" until an
    ''' operation succeeds.
    ''' </summary>
    Public Sub New()

        rowguid = System.Guid.NewGuid
        codice = Guid.Empty
        concedi = "S"
        nega = "N"
        abilitati = ""
        preclusi = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub

    Public Function Insert(ByRef DB As SQL) As String
        ' The inserting user is filled in only when the caller left it empty, so a value already
        ' set on the object is kept.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strsql As String = "INSERT seltaren_privacy (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & validatedata.SQLDateTime(inserimento_data) & "," & validatedata.SQLString(inserimento_medico, 0, True) & ")"
        ' If the INSERT fails the method returns at once and no UPDATE runs. If it succeeds but
        ' Update fails, the row stays with only the three inserted columns set and rc carries the
        ' update's result.
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then Return rc
        rc = Me.Update(DB)

        Return rc
    End Function
    ''' <summary>
    ''' Same two steps as Insert but through UpdateNet, so inserimento_medico, aggiornamento_data
    ''' and aggiornamento_medico are written exactly as they stand on the object, with no defaulting
    ''' to the current user.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String

        Dim strsql As String = "INSERT seltaren_privacy (rowguid,inserimento_data,inserimento_medico) VALUES('{" & rowguid.ToString & "}'," & validatedata.SQLDateTime(inserimento_data) & "," & validatedata.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strsql)
        If rc <> "OK" Then Return rc
        rc = Me.UpdateNet(DB)

        Return rc
    End Function

    ''' <summary>
    ''' Stamps the update time and the user from DB.CodiceFiscaleUtente, then writes through
    ''' UpdateNet; InsertNet skips this stamping.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB)
        Return rc


    End Function
    ''' <summary>
    ''' Builds one UPDATE that rewrites the consent and audit columns, always clears
    ''' token_postazione and matches by rowguid. With return_script True the statement plus a
    ''' trailing semicolon is returned unexecuted and rc is left unchanged; otherwise rc takes
    ''' DB.ExecCommand's result.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim extra As String = ""
        ' On a shared archive the sync timestamp is appended as the current time; otherwise
        ' ultima_sincronizzazione is not touched in the table.
        If DB.Archivio_Rete <> "" Then
            Me.code()
            extra = ",ultima_sincronizzazione = " & validatedata.SQLDateTime(Now)
        End If

        Dim strsql As String = "UPDATE seltaren_privacy set concedi = " & validatedata.SQLString(concedi, 0, True) & ",nega = " & validatedata.SQLString(nega, 0, True) & ",abilitati = " & validatedata.SQLString(abilitati, 0, True) & ",preclusi = " & validatedata.SQLString(preclusi, 0, True) & ",inserimento_data = " & validatedata.SQLDateTime(inserimento_data) & ",inserimento_medico = " & validatedata.SQLString(inserimento_medico, 0, True) & ",aggiornamento_data = " & validatedata.SQLDateTime(aggiornamento_data) & ",aggiornamento_medico = " & validatedata.SQLString(aggiornamento_medico, 0, True) & ",token_postazione = ''" & extra & " WHERE rowguid = '{" & rowguid.ToString & "}'"
        If return_script = True Then
            ' decode runs on both paths, so whatever code did above is undone before the object is
            ' used again.
            If DB.Archivio_Rete <> "" Then Me.decode()
            Return strsql & ";"
        Else
            rc = DB.ExecCommand(strsql)
            If DB.Archivio_Rete <> "" Then Me.decode()
            Return rc
        End If

    End Function

    ''' <summary>
    ''' The update time and user are stamped first because they become the time and user of the
    ''' seltaren_cancellazioni entry, with tipo_canc (default "AUT") as its type.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim strsql As String = "DELETE FROM seltaren_privacy  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strsql)
        ' A failed delete leaves no entry in seltaren_cancellazioni.
        If rc <> "OK" Then Return rc
        strsql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & validatedata.SQLString("seltaren_privacy", 0, True) & "," & validatedata.SQLGuid(rowguid) & "," & validatedata.SQLDateTime(aggiornamento_data) & "," & validatedata.SQLString(aggiornamento_medico, 0, True) & "," & validatedata.SQLString(tipo_canc, 0, True) & ")"
        ' rc ends as the result of this insert, so a failure here does not mean the row itself
        ' survived; the DELETE above already succeeded.
        rc = DB.ExecCommand(strsql)

        Return rc
    End Function
    ''' <summary>
    ''' The guid is written in braces inside quotes, the same literal form used by every statement
    ''' in this class.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String
        Dim strsql As String = "SELECT * FROM seltaren_privacy WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strsql, DB)
        Return rc
    End Function

    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim dw As myDataView = Nothing
        ' Any getView result other than "OK" is passed back as is; an empty view gives "NF" and
        ' leaves the fields unchanged.
        rc = DB.getView(dw, strSQL, "seltaren_privacy")
        If rc <> "OK" Then Return rc
        If dw.Count > 0 Then
            rc = Me.Load_Record(dw, DB)
        Else
            rc = "NF"
        End If

        Return rc
    End Function
    ''' <summary>
    ''' Copies only row 0, even when the view holds several rows; strings go through getStringValue
    ''' with True and dates through getDateTimeValue. On an empty view rc becomes "NF" and no field
    ''' changes.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL) As String

        If Dw.Count > 0 Then
            ' rowguid is taken straight from the cell, with no DBNull check.
            Me.rowguid = Dw.Item(0)("rowguid")
            concedi = Dw.getStringValue(0, "concedi", True)
            nega = Dw.getStringValue(0, "nega", True)
            abilitati = Dw.getStringValue(0, "abilitati", True)
            preclusi = Dw.getStringValue(0, "preclusi", True)
            inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(0, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(0, "ultima_sincronizzazione")
            If DB.Archivio_Rete <> "" Then Me.decode()
            rc = "OK"
        Else
            rc = "NF"
        End If

        Return rc
    End Function
End Class

' Holds the single configuration row of the seltaren_config table, keyed by codice, and moves it
' between object fields, a live database reached through the SQL wrapper, and an offline DataSet
' built from a schema. Each database or DataSet method reports its outcome as a short string that
' it also keeps in rc. That string is "OK" on success, "NF" when no row is found, "DK" when Insert
' finds the key already taken, or whatever code the SQL wrapper returned. Insert writes only four
' columns and then relies on Update for the rest, while titolare_archivio is written only by
' Update_Titolare. The offline path pairs DisconnectDataSet, which builds an empty table from
' Schema, with Load_Record_Disconnesso and Update_Disconnesso, which read and write its first row.
Imports System.IO
Imports System.Xml.Serialization

Public Class Record_Config
    Inherits SerializableData

    ''' <summary>
    ''' Each new instance gets a fresh GUID; Read and Load_Record_Disconnesso replace it with the
    ''' stored one.
    ''' </summary>
    Public rowguid As Guid = Guid.NewGuid
    Public codice As Integer = 1												' Required
    Public versione As Integer
    ''' <summary>
    ''' Update stores this upper-cased; Insert first stores it as given, and the Update call that
    ''' follows then rewrites it upper-cased.
    ''' </summary>
    Public controllo_accessi As String = "N"											' Optional
    ''' <summary>
    ''' The same default date is what getDateTimeValue returns for null or unreadable dates in the
    ''' offline DataSet.
    ''' </summary>
    Public ultima_sincronizzazione As Date = "01/01/1800"								' Optional
    Public ultimo_backup As Date = "01/01/1800"								' Optional
    Public hasc1 As String = ""											' Optional
    Public hasc2 As String = ""											' Optional
    ''' <summary>
    ''' Set_Default fills this with a fixed run of N characters; Read and the offline loader replace
    ''' it with the stored text.
    ''' </summary>
    Public tabelle_sincronizzate As String
    Public titolare_archivio As String
    ''' <summary>
    ''' Read loads this only when the column is present in the result, so a table without it leaves
    ''' the current value untouched; the offline schema has no column for it or for
    ''' aggiornamento_forzato.
    ''' </summary>
    Public forza_download_record_postazione As Boolean
    Public aggiornamento_forzato As Boolean
    Dim mysec As Security

    <XmlIgnore()> Public Const tableName As String = "seltaren_config"
    ''' <summary>
    ''' Holds the last status code from any database or DataSet method; the parameterless
    ''' constructor starts it at "NF".
    ''' </summary>
    <XmlIgnore()> Public rc As String

    ''' <summary>
    ''' Builds the copy through the release-string constructor, which floors versione at 34, then
    ''' overwrites every persisted field, versione included, so the copy matches the source; rc is
    ''' not copied.
    ''' </summary>
    Public Function clone() As Record_Config
        clone = New Record_Config(versione.ToString)
        With clone
            .rowguid = rowguid
            .codice = codice
            .versione = versione
            .controllo_accessi = controllo_accessi
            .ultima_sincronizzazione = ultima_sincronizzazione
            .ultimo_backup = ultimo_backup
            .hasc1 = hasc1
            .hasc2 = hasc2
            .tabelle_sincronizzate = tabelle_sincronizzate
            .titolare_archivio = titolare_archivio
            .forza_download_record_postazione = forza_download_record_postazione
            .aggiornamento_forzato = aggiornamento_forzato
        End With
    End Function

    ''' <summary>
    ''' The release string becomes the starting version, floored at 34: "30" gives 34, while "40"
    ''' stays 40. Defaults are applied afterwards.
    ''' </summary>
    Public Sub New(ByVal Release_DB_Assistiti As String)
        versione = Qy.CIntx(Release_DB_Assistiti)
        versione = Math.Max(versione, 34)               ' Minimo richiesto dal software 4.10.0.45
        Set_Default()
    End Sub
    Public Sub Set_Default()
        tabelle_sincronizzate = "NNNNNNNNNNNNNNNNNNNNNNNNNNNNNNNNNNNNNNNN"
    End Sub


    ''' <summary>
    ''' Looks for a row with the same codice first and returns "DK" without writing if one exists;
    ''' otherwise it inserts the key columns and calls Update, so the two statements together set
    ''' every column that Update handles. A failing lookup or insert returns its code and skips the
    ''' later steps.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        Dim myView As myDataView = Nothing
        Dim sql As String = "SELECT * FROM seltaren_config WHERE codice = " & ValidateData.SQLInteger(codice)
        rc = DB.getView(myView, sql, tableName)
        If rc <> "OK" Then Return rc
        If myView.Count > 0 Then
            rc = "DK" : Return rc
        End If
        sql = "INSERT seltaren_config (rowguid,codice,versione,controllo_accessi) VALUES (" & _
            ValidateData.SQLGuid(rowguid) & "," & _
            ValidateData.SQLInteger(codice) & "," & _
            ValidateData.SQLInteger(versione) & "," & _
            ValidateData.SQLString(controllo_accessi, 0, True) & ")"
        rc = DB.ExecCommand(sql)
        If rc <> "OK" Then Return rc
        rc = Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Writes every column except rowguid and titolare_archivio, matching the row by codice; the
    ''' two booleans go through BoolToString, and controllo_accessi is upper-cased before it is
    ''' stored.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        Dim sql As String = "UPDATE seltaren_config set " & _
            "codice = " & ValidateData.SQLInteger(codice) & _
            ",versione = " & ValidateData.SQLInteger(versione) & _
        ",hasc1 = " & ValidateData.SQLString(hasc1, 0, True) & _
        ",hasc2 = " & ValidateData.SQLString(hasc2, 0, True) & _
        ",tabelle_sincronizzate = " & ValidateData.SQLString(tabelle_sincronizzate, 0, True) & _
        ",forza_download_record_postazione = " & ValidateData.SQLString(ValidateData.BoolToString(forza_download_record_postazione), 0, True) & _
        ",aggiornamento_forzato = " & ValidateData.SQLString(ValidateData.BoolToString(aggiornamento_forzato), 0, True) & _
        ",controllo_accessi = " & ValidateData.SQLString(controllo_accessi.ToUpper, 0, True) & _
        ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(ultima_sincronizzazione) & _
        ",ultimo_backup = " & ValidateData.SQLDateTime(ultimo_backup) & _
        " WHERE codice = '" & codice & "'"
        rc = DB.ExecCommand(sql)
        Return rc
    End Function


    ''' <summary>
    ''' Only this method persists titolare_archivio, so callers that change that field must call it
    ''' in addition to Update.
    ''' </summary>
    Public Function Update_Titolare(ByRef DB As SQL) As String
        Dim sql As String = "UPDATE seltaren_config set " & _
            "titolare_archivio = " & ValidateData.SQLString(titolare_archivio, 0, True) & _
            " WHERE codice = '" & codice & "'"
        rc = DB.ExecCommand(sql)
        Return rc
    End Function
    ''' <summary>
    ''' Decides from the version already loaded in DB.Config whether aggiornamento_forzato is
    ''' written: the threshold is 97 for a pazienti database and 12 for any other type. Below the
    ''' threshold only versione is updated. For example, a pazienti database at 96 gets just the
    ''' version, while one at 97 also gets the flag.
    ''' </summary>
    Public Function Update_Version(ByRef DB As SQL, ByVal tipo_db As [Global].DFDenums.DB.tipo_database) As String
        Dim forzo As Boolean
        If tipo_db = [Global].DFDenums.DB.tipo_database.pazienti Then
            forzo = (DB.Config.versione < 97)
        Else
            forzo = (DB.Config.versione < 12)
        End If
        Dim sql As String = "UPDATE seltaren_config set " & _
            "versione = " & ValidateData.SQLString(versione, 0, True) & _
            If(forzo, "", ", aggiornamento_forzato = " & ValidateData.SQLString(ValidateData.BoolToString(aggiornamento_forzato), 0, True)) & _
            " WHERE codice = '" & codice & "'"
        rc = DB.ExecCommand(sql)
        Return rc
    End Function


    ''' <summary>
    ''' The codice argument selects the row, while Me.codice receives the stored value. Only the
    ''' first row of the result is loaded, and the "NF" outcome leaves all fields unchanged.
    ''' </summary>
    Public Function Read(ByVal codice As String, ByRef DB As SQL) As String
        Dim myView As myDataView = Nothing
        Dim sql As String = "SELECT * FROM seltaren_config WHERE codice = '" & codice & "'"
        rc = DB.getView(myView, sql, tableName)
        If rc <> "OK" Then Return rc
        If myView.Count > 0 Then
            With myView
                rowguid = .Item(0)("rowguid")
                Me.codice = .getIntegerValue(0, "codice")
                Me.versione = .getIntegerValue(0, "versione")
                Me.controllo_accessi = .getStringValue(0, "controllo_accessi", True)
                Me.ultima_sincronizzazione = .getDateTimeValue(0, "ultima_sincronizzazione")
                Me.ultimo_backup = .getDateTimeValue(0, "ultimo_backup")
                Me.hasc1 = .getStringValue(0, "hasc1", True)
                Me.hasc2 = .getStringValue(0, "hasc2", True)
                Me.tabelle_sincronizzate = .getStringValue(0, "tabelle_sincronizzate", True)
                Me.titolare_archivio = .getStringValue(0, "titolare_archivio", True)
                Me.aggiornamento_forzato = ValidateData.StringToBool(.getStringValue(0, "aggiornamento_forzato", True))
                If .Table.Columns.Contains("forza_download_record_postazione") Then
                    forza_download_record_postazione = ValidateData.StringToBool(.getStringValue(0, "forza_download_record_postazione", True))
                End If
            End With
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Serves as the parameterless constructor that XML serialization needs; it also creates a
    ''' Security instance, which the release-string constructor does not.
    ''' </summary>
    Public Sub New()
        mysec = New Security
        versione = 34
        Set_Default()
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Returns the default date instead of throwing, both for DBNull and for any value that CDate
    ''' cannot convert.
    ''' </summary>
    Public Function getDateTimeValue(ByVal obj As Object) As Date
        Try
            If obj Is DBNull.Value Then Return "01/01/1800"
            Return CDate(obj)
        Catch ex As Exception
            Return "01/01/1800"
        End Try
    End Function

    ''' <summary>
    ''' Copies the persisted fields into the first row of the first table and returns "NF" when that
    ''' table has no rows. The two boolean flags are not written, since the schema has no columns
    ''' for them.
    ''' </summary>
    Public Function Update_Disconnesso(ByVal Ds As DataSet) As Object
        Dim table As DataTable = Ds.Tables(0)
        Dim i As Integer = 0
        If table.Rows.Count < 1 Then
            rc = "NF" : Return rc
        End If
        With table.Rows(i)     ' è una chiave univoca quindi cambia UNA riga
            .Item("rowguid") = rowguid
            .Item("codice") = codice
            .Item("versione") = versione
            .Item("controllo_accessi") = controllo_accessi
            .Item("hasc1") = hasc1
            .Item("hasc2") = hasc2
            .Item("tabelle_sincronizzate") = tabelle_sincronizzate
            .Item("ultima_sincronizzazione") = ultima_sincronizzazione
            .Item("ultimo_backup") = ultimo_backup
            .Item("titolare_archivio") = titolare_archivio
        End With
        rc = "OK"
        Return rc
    End Function

    ''' <summary>
    ''' Reads the first row back into the fields. Appending "" turns DBNull text columns into empty
    ''' strings, and dates go through getDateTimeValue; the boolean flags keep their current values,
    ''' and "NF" leaves every field as it was.
    ''' </summary>
    Public Function Load_Record_Disconnesso(ByVal Ds As DataSet) As String
        Dim table As DataTable = Ds.Tables(0)
        If table.Rows.Count > 0 Then
            Dim i As Integer = 0
            rowguid = table.Rows(i)("rowguid")
            codice = CInt(table.Rows(i)("codice"))
            versione = CInt(table.Rows(i)("versione"))
            controllo_accessi = table.Rows(i)("controllo_accessi") & ""
            hasc1 = table.Rows(i)("hasc1") & ""
            hasc2 = table.Rows(i)("hasc2") & ""
            tabelle_sincronizzate = table.Rows(i)("tabelle_sincronizzate") & ""
            ultima_sincronizzazione = getDateTimeValue(table.Rows(i)("ultima_sincronizzazione"))
            ultimo_backup = getDateTimeValue(table.Rows(i)("ultimo_backup"))
            titolare_archivio = table.Rows(i)("titolare_archivio") & ""
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Builds the XSD for an offline DataSet whose seltaren_config table has the persisted columns
    ''' plus token_postazione, which this class neither reads nor writes. Every element has
    ''' minOccurs set to 0, so each column is optional.
    ''' </summary>
    Public Shared Function Schema() As String
        Dim sc As String = ""

        sc &= "<?xml version=""1.0"" standalone=""yes""?>"
        sc &= "<xs:schema id=""NewDataSet"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">"
        sc &= "<xs:element name=""NewDataSet"" msdata:IsDataSet=""true"" msdata:UseCurrentLocale=""true"">"
        sc &= "<xs:complexType>"
        sc &= "<xs:choice minOccurs=""0"" maxOccurs=""unbounded"">"
        sc &= "<xs:element name=""seltaren_config"">"
        sc &= "<xs:complexType>"
        sc &= "<xs:sequence>"
        sc &= "<xs:element name=""rowguid"" msdata:DataType=""System.Guid, mscorlib, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"" type=""xs:string"" minOccurs=""0"" />"
        sc &= "<xs:element name=""codice"" type=""xs:int"" minOccurs=""0"" />"
        sc &= "<xs:element name=""versione"" type=""xs:int"" minOccurs=""0"" />"
        sc &= "<xs:element name=""controllo_accessi"" type=""xs:string"" minOccurs=""0"" />"
        sc &= "<xs:element name=""ultima_sincronizzazione"" type=""xs:dateTime"" minOccurs=""0"" />"
        sc &= "<xs:element name=""ultimo_backup"" type=""xs:dateTime"" minOccurs=""0"" />"
        sc &= "<xs:element name=""hasc1"" type=""xs:string"" minOccurs=""0"" />"
        sc &= "<xs:element name=""hasc2"" type=""xs:string"" minOccurs=""0"" />"
        sc &= "<xs:element name=""tabelle_sincronizzate"" type=""xs:string"" minOccurs=""0"" />"
        sc &= "<xs:element name=""titolare_archivio"" type=""xs:string"" minOccurs=""0"" />"
        sc &= "<xs:element name=""token_postazione"" type=""xs:string"" minOccurs=""0"" />"
        sc &= "</xs:sequence>"
        sc &= "</xs:complexType>"
        sc &= "</xs:element>"
        sc &= "</xs:choice>"
        sc &= "</xs:complexType>"
        sc &= "</xs:element>"
        sc &= "</xs:schema>"

        Return sc
    End Function

    ' Set New mode
    Public Shared Function DisconnectDataSet() As DataSet
        ' The returned DataSet has the seltaren_config table but no rows, so Update_Disconnesso
        ' returns "NF" on it until a row is added.
        Dim oTextReader As New StringReader(Schema)
        Dim oDataSet As New DataSet()
        oDataSet.ReadXmlSchema(oTextReader)
        Return oDataSet
    End Function

End Class

' Holds vaccination lookup data read from ds_immunizzazioni.xml in the setup directory and hands
' out filtered tables from it. The constructor loads the file into one DataSet, which every
' property and search method reads. If loading fails, the error is only logged. Most tab_
' properties pass a selected row to getTable, which narrows a table by that row's categoria_Id or
' regione_Id and otherwise falls back to rows where those keys are null. tab_categoria and
' doppioCatalogo filter categories by the owner's region, and save_ds writes the set back with
' campagna and versione elements added.
Imports System.IO
Imports System.Xml

Public Class DS_Immunizzazioni

    Private ds_name As String = "Immunizzazioni"
    Dim myDataSet As DataSet = New DataSet(ds_name)
    Private _versione As String = "1"
    Private _campagna As String = "2017-2018"
    Private _prontuario As String = "3854"
    Private categorie As XmlNodeList

    ''' <summary>
    ''' These header values come from the first row of the table named like the DataSet. A missing
    ''' table, row or column yields the fallback instead of an exception: "" here, and "0" for
    ''' prontuario.
    ''' </summary>
    Public ReadOnly Property versione() As String
        Get
            Try
                Return myDataSet.Tables(ds_name).Rows(0)("versione")
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property campagna() As String
        Get
            Try
                Return myDataSet.Tables(ds_name).Rows(0)("campagna")
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property prontuario() As String
        Get
            Try
                Return myDataSet.Tables(ds_name).Rows(0)("prontuario")
            Catch ex As Exception
                Return "0"
            End Try
        End Get
    End Property
    Public ReadOnly Property tab_indicatore(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("indicatore", tipo)
        End Get
    End Property

    Public ReadOnly Property tab_categoria_rischio(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("categoria_di_rischio", tipo)
        End Get
    End Property

    Public ReadOnly Property tab_condizione_rischio(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("condizione_sanitaria_rischio", tipo)
        End Get
    End Property

    Public ReadOnly Property tab_metodo_pagamento(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("pagamento", tipo)
        End Get
    End Property

    ''' <summary>
    ''' Always returns a new table, never the stored one. With no row or an empty codice, the result
    ''' is an empty table with the right columns. Otherwise a categoria_Id match wins, then a
    ''' regione_Id match, then rows where the key columns present are null; a table with neither
    ''' column is copied whole. Example: categoria_Id 5 and regione_Id 8, with no rows for either,
    ''' select the rows with both keys null.
    ''' </summary>
    Private Function getTable(ByVal table_name As String, ByVal tipo As DataRowView) As DataTable
        Dim selection() As DataRow = Nothing
        Dim tableStruct = myDataSet.Tables(table_name).Clone

        If tipo IsNot Nothing Then
            ' Concatenating with "" turns DBNull into an empty string, so a missing key simply
            ' skips that filter step.
            Dim idRegione As String = tipo("regione_Id") & ""
            Dim codice As String = tipo("codice") & ""
            Dim categoria As String = tipo("categoria_Id") & ""
            If String.IsNullOrEmpty(codice) Then
                Return myDataSet.Tables(table_name).Clone
            End If

            If tableStruct.Columns.Contains("categoria_Id") AndAlso categoria <> "" Then
                ' The key is inserted without quotes, so it must be a plain number for the filter
                ' expression to parse.
                selection = myDataSet.Tables(table_name).Select(String.Format("categoria_Id = {0}", categoria))

            End If
            If (selection Is Nothing OrElse selection.Count = 0) AndAlso tableStruct.Columns.Contains("regione_Id") AndAlso idRegione <> "" Then
                selection = myDataSet.Tables(table_name).Select(String.Format("regione_Id = {0}", idRegione))
            End If
        Else
            Return myDataSet.Tables(table_name).Clone
        End If
        If selection Is Nothing OrElse selection.Count = 0 Then
            Dim list As New List(Of String)
            If tableStruct.Columns.Contains("regione_Id") Then
                list.Add("regione_Id is null")
            End If
            If tableStruct.Columns.Contains("categoria_Id") Then
                list.Add("categoria_Id is null")
            End If
            If list.Count = 0 Then
                Return myDataSet.Tables(table_name).Copy
            End If
            selection = myDataSet.Tables(table_name).Select(String.Join(" and ", list.ToArray))
        End If

            ' ImportRow copies each selected row, with its values and row state, into the empty
            ' clone.
            For Each r As DataRow In selection
                tableStruct.ImportRow(r)
            Next

        Return tableStruct

    End Function

    Public ReadOnly Property tab_mancata_somministrazione(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("mancata_somministrazione", tipo)
        End Get
    End Property

    Public ReadOnly Property tab_sito_somministrazione(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("sito_somministrazione", tipo)
        End Get
    End Property

    Public ReadOnly Property tab_via_somministrazione(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("via_somministrazione", tipo)
        End Get
    End Property

    Public ReadOnly Property tab_reazioni_avverse(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("reazione", tipo).Copy
        End Get
    End Property

    Public ReadOnly Property tab_stato(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("stato", tipo)
        End Get
    End Property

    Public ReadOnly Property tab_PPIP(Optional ByVal tipo As DataRowView = Nothing) As DataTable
        Get
            Return getTable("PPIP", tipo)
        End Get
    End Property

    ''' <summary>
    ''' Lists categories sorted by descrizione. With a double catalogue, showLegacy adds the
    ''' national rows (empty idRegione) to the regional ones. Without a double catalogue, Emilia
    ''' owners see regional rows and all others see national rows.
    ''' </summary>
    Public ReadOnly Property tab_categoria(showLegacy As Boolean) As DataTable
        Get
            ' filtro i tipi di vaccino per categorie
            Dim dvCategoria As New DataView(myDataSet.Tables("categoria"))
            Dim FiltroCategoria = ""
            If doppioCatalogo Then
                If showLegacy Then
                    FiltroCategoria = "idRegione = '' or idRegione = " & ValidateData.SQLString(GB.obj_Titolare.Regione3, 0, True)
                Else
                    FiltroCategoria = "idRegione = " & ValidateData.SQLString(GB.obj_Titolare.Regione3, 0, True)
                End If
            Else
                If GB.obj_Titolare.isEmilia Then
                    FiltroCategoria = "idRegione = " & ValidateData.SQLString(GB.obj_Titolare.Regione3, 0, True)
                Else
                    FiltroCategoria = "idRegione = ''"
                End If
            End If
            dvCategoria.RowFilter = FiltroCategoria
            dvCategoria.Sort = "descrizione ASC"
            ' Clone plus Merge gives a detached table holding the filtered, sorted rows, so the
            ' pseudo-row below does not reach the DataSet.
            Dim tabEmtyCat = dvCategoria.ToTable.Clone
            tabEmtyCat.Merge(dvCategoria.ToTable)
            ' The showlegacy pseudo-row is appended after the sorted rows, as an entry a caller
            ' can recognise by that code.
            If doppioCatalogo And Not showLegacy Then
                Dim r As DataRow = tabEmtyCat.Rows.Add()
                r("codice") = "showlegacy"
                r("descrizione") = "mostra anche vaccinazioni nazionali ..."
                r = Nothing
            End If
            Return tabEmtyCat
        End Get
    End Property

    Public ReadOnly Property tab_tipo_vaccino(Optional ByVal tipo As DataRowView = Nothing, Optional ByVal fornitoDaAsl As Boolean = False) As DataTable
        Get
            Dim v As DataTable = myDataSet.Tables("tipo_vaccino").Clone
            If fornitoDaAsl Then
                ' Keeps only vaccines whose fornitoASL is S or blank, after getTable's category
                ' and region filtering.
                Dim r() As DataRow = getTable("tipo_vaccino", tipo).Select("(fornitoASL = 'S' or fornitoASL = '')")
                For Each data As DataRow In r
                    v.ImportRow(data)
                Next

            Else
                v = getTable("tipo_vaccino", tipo)
            End If
            Return v
        End Get
    End Property

    ''' <summary>
    ''' With no arguments, the stored table itself is returned, so changes to it reach the DataSet.
    ''' Otherwise rows matching codice_aic OR nome, with quotes doubled, are copied into a new
    ''' table.
    ''' </summary>
    Public ReadOnly Property tab_lotti(Optional ByVal codice_aic As String = "", Optional ByVal nome As String = "") As DataTable
        Get
            If codice_aic = "" And nome = "" Then
                Return myDataSet.Tables("lotti_vaccini")
            Else
                Dim filtro As String = ""
                If codice_aic <> "" Then filtro = "codice_aic = '" & Replace(codice_aic, "'", "''") & "'"
                If nome <> "" Then
                    If filtro <> "" Then filtro += " OR "
                    filtro += "nome = '" & Replace(nome, "'", "''") & "'"
                End If
                Dim tabella As DataTable = myDataSet.Tables("lotti_vaccini").Clone
                ' The blank row is added before the matches, so the filtered result starts with an
                ' empty entry even when nothing matches.
                tabella.Rows.Add()
                Dim r As DataRow()
                r = myDataSet.Tables("lotti_vaccini").Select(filtro)
                For Each elem As DataRow In r
                    tabella.ImportRow(elem)
                Next
                Return tabella
            End If
        End Get
    End Property


    ''' <summary>
    ''' The value is computed on first access and cached in the nullable field.
    ''' </summary>
    Private _doppioCatalogo As Boolean?
    Public ReadOnly Property doppioCatalogo As Boolean
        Get
            If Not _doppioCatalogo.HasValue Then
                If GB.obj_Titolare.isEmilia Then ' in Emilia il doppio catalogo non gestisce la mappatura sui codici ministeriali
                    _doppioCatalogo = False
                Else
                    Dim dvCategoria As New DataView(myDataSet.Tables("categoria"))
                    dvCategoria.RowFilter = "idRegione = '' or idRegione = " & ValidateData.SQLString(GB.obj_Titolare.Regione3, 0, True)
                    ' The filter admits only national and owner-region rows, so more than one
                    ' distinct idregione means both kinds exist.
                    _doppioCatalogo = dvCategoria.ToTable(True, "idregione").Rows.Count > 1
                    dvCategoria = Nothing
                End If
            End If
            Return _doppioCatalogo.Value
        End Get
    End Property

    ''' <summary>
    ''' Inserts a placeholder row at the top only when the table already has rows: Integer columns
    ''' get -1 and every other column an empty string.
    ''' </summary>
    Private Sub addEmptyRow(ByRef table As DataTable)
        Dim r As DataRow
        If table.Rows.Count > 0 Then
            r = table.NewRow
            For Each c As DataColumn In table.Columns
                If c.DataType Is GetType(Integer) Then
                    r(c.ColumnName) = -1
                Else
                    r(c.ColumnName) = ""
                End If
            Next
            table.Rows.InsertAt(r, 0)
        End If
    End Sub

    ''' <summary>
    ''' Exact codice match with single quotes doubled so the value stays a literal. Returns an empty
    ''' array when nothing matches.
    ''' </summary>
    Public Function cerca_tipo(ByVal valore As String) As Data.DataRow()
        Dim r() As Data.DataRow = myDataSet.Tables("tipo_vaccino").Select("codice = '" & Replace(valore, "'", "''") & "'")
        Return r
    End Function

    Public Function cerca_cat_rischio(ByVal valore As String) As Data.DataRow()
        Dim r() As Data.DataRow = myDataSet.Tables("categoria_di_rischio").Select("codice = '" & Replace(valore, "'", "''") & "'")
        Return r
    End Function

    ''' <summary>
    ''' Uses the first row matching codice in the named table. It prefers that row's codiceReg, when
    ''' the column exists and is not blank after eTrim, over codice; no match gives an empty string.
    ''' </summary>
    Public Function get_codice_regionale(ByVal tabella As String, ByVal codice_categoria As String) As String
        Dim r() As DataRow = myDataSet.Tables(tabella).Select(String.Format("codice = '{0}'", Replace(codice_categoria, "'", "''")))
        If r Is Nothing OrElse r.Count = 0 Then
            Return ""
        Else
            If r(0).Table.Columns.Contains("codiceReg") AndAlso Not String.IsNullOrEmpty(eTrim(r(0)("codiceReg"), 0)) Then
                Return eTrim(r(0)("codiceReg"), 0)
            Else
                Return eTrim(r(0)("codice"), 0)
            End If
        End If
    End Function

    ''' <summary>
    ''' Fills the three outputs from the first risk category with that codice. All three become
    ''' empty when none matches, and missing codiceReg or descrizione columns give empty strings.
    ''' </summary>
    Public Sub get_dettagli_categoria_rischio(ByVal codice_categoria As String, ByRef codice_regionale As String, ByRef descrizione As String, ByRef tipo As String)
        Dim r() As DataRow = myDataSet.Tables("categoria_di_rischio").Select(String.Format("codice = '{0}'", Replace(codice_categoria, "'", "''")))
        If r Is Nothing OrElse r.Count = 0 Then
            codice_regionale = ""
            descrizione = ""
            tipo = ""
        Else
            codice_regionale = If(r(0).Table.Columns.Contains("codiceReg"), r(0)("codiceReg") & "", "")
            descrizione = If(r(0).Table.Columns.Contains("descrizione"), r(0)("descrizione") & "", "")
            tipo = eTrim(r(0)("tipo"), 0)
        End If

    End Sub

    Public Sub New()
        Try
            ' A failed load is logged rather than thrown, so the object is still created with no
            ' tables and the header properties return their fallbacks.
            myDataSet.ReadXml(GB.SetupDirectory & "ds_immunizzazioni.xml")
        Catch ex As Exception
            LogApplicativo.Error("Impossibile caricare il dataset delle vaccinazioni dal file: " & vbCrLf & GB.SetupDirectory & "ds_immunizzazioni.xml", ex)
        End Try
    End Sub

    Public Sub save_ds()
        Dim s As String
        s = myDataSet.GetXml
        Dim xmlDoc = New XmlDocument
        xmlDoc.LoadXml(s)
        ' PrependChild puts each new element first under the root, so versione, added second, ends
        ' up before campagna; the file in the setup directory is then overwritten.
        xmlDoc.DocumentElement.PrependChild(xmlDoc.CreateElement("campagna")).InnerText = _campagna
        xmlDoc.DocumentElement.PrependChild(xmlDoc.CreateElement("versione")).InnerText = _versione
        xmlDoc.Save(GB.SetupDirectory & "ds_immunizzazioni.xml")
    End Sub

End Class

' Loads one row of the frm_tab17 table into read-only properties and lists all such rows.
' ReadByGuid and ReadByCodice build a query, and Read fetches it through SQL.getView and copies
' only the first row via Load_Record. Each step stores its outcome in rc: "OK", "NF" when nothing
' matched, or the text returned by getView. ElencoCodiciPrescrivibilita reads through
' GB.MyTB.getViewLocal and loads every row into its own instance.
Imports System.Xml.Serialization

Public Class frm_tab17_prescrivibilita
    Public ReadOnly Property rowguid As Guid
    Public ReadOnly Property codice As String = ""
    Public ReadOnly Property descrizione As String = ""
    Public ReadOnly Property descrizione_estesa As String = ""
    Public ReadOnly Property attivo As Boolean = False
    Public ReadOnly Property descrizione_fotocopie As String = ""
    Public ReadOnly Property numero_massimo_pezzi As Integer = 0
    Public ReadOnly Property tdl As Boolean = False
    Public Const tablename As String = "frm_tab17"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Starts as "NF" so an object that was never read reports not found, and XmlIgnore keeps it
    ''' out of XML serialization.
    ''' </summary>
    <XmlIgnore()> Public Property rc As String = "NF"

    Public Function ReadByGuid(_rowguid As Guid, ByRef DB As SQL) As String
        Dim Str As String = String.Format("SELECT * FROM {0} WHERE rowguid = '", tablename) & _rowguid.ToString & "'"
        rc = Read(Str, DB)
        Return rc
    End Function

    Public Function ReadByCodice(codice As String, ByRef DB As SQL) As String
        Dim Str As String = String.Format("SELECT * FROM {0} WHERE codice = {1}", tablename, ValidateData.SQLString(codice, 0, True))
        rc = Read(Str, DB)
        Return rc
    End Function

    Private Function Read(strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, tablename)
        ' A failed getView result is passed back unchanged and no property is touched.
        If rc <> "OK" Then Return rc
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    Public Function Load_Record(Dw As myDataView, ByRef DB As SQL, Optional riga As Integer = 0) As String
        If Dw.Count > 0 Then
            ' Writes the hidden backing fields of the ReadOnly auto-properties, which only code
            ' inside the class can assign. The DB argument is not read here.
            _rowguid = CType(Dw(riga).Item("rowguid"), Guid)
            _codice = CStr(Dw(riga).Item("codice"))
            _descrizione = Dw.getStringValue(riga, "descrizione", True)
            _descrizione_estesa = Dw.getStringValue(riga, "descrizione_estesa", True)
            _attivo = ValidateData.StringToBool(Dw.getStringValue(riga, "elemento_attivo", True))
            _descrizione_fotocopie = Dw.getStringValue(riga, "descrizione_fotocopie", True)
            _numero_massimo_pezzi = CInt(Dw.getIntegerValue(riga, "numero_massi_pezzi"))
            _tdl = ValidateData.StringToBool(Dw.getStringValue(riga, "tdl", True))
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    Public Function clone() As Object
        ' Shallow copy, and since every member is a string, Boolean, Integer or Guid, the copy
        ' shares no mutable state with the original.
        Return MemberwiseClone()
    End Function


    ''' <summary>
    ''' restituisce la lista dei codici di prescrivibilità
    ''' </summary>
    Public Shared Function ElencoCodiciPrescrivibilita(Optional solo_attivi As Boolean = True) As Dictionary(Of String, frm_tab17_prescrivibilita)

        Dim Str As String = String.Format("SELECT * FROM {0}", tablename)

        If solo_attivi Then
            Str &= " WHERE elemento_attivo = 'S'"
        End If

        Dim dv As New myDataView
        Dim ris As String = GB.MyTB.getViewLocal(Str, tablename, dv)

        ' On a read error the failure is logged and Nothing is returned, so callers must test for
        ' Nothing rather than for an empty dictionary.
        If ris <> "OK" Then
            LogApplicativo.[Error]("Errore durante la lettura dei codici di prescrivibilità (frm_tab17_prescrivibilita.ElencoCodiciPrescrivibilita)" & vbCrLf & ris)
            Return Nothing
        Else
            Dim dict As New Dictionary(Of String, frm_tab17_prescrivibilita)()

            For i As Integer = 0 To dv.Count - 1
                Dim item As New frm_tab17_prescrivibilita()

                item.Load_Record(dv, GB.MyTB, i)

                ' Keys are codice with surrounding spaces trimmed, and if two rows trim to the
                ' same key, the later row replaces the earlier one.
                dict(item.codice.Trim) = item
            Next

            Return dict
        End If

    End Function

End Class

''' <summary>
''' Stores when each kind of reference database was last updated, to which version and for which
''' region, in tab_aggiornamento_banche_dati. The nested tipiBancaDati class supplies the fixed kind
''' codes written to tipo_banca_dati. Insert, InsertNet, Update and UpdateNet all run the same
''' upsert from getUpsertQuery, so the rowguid, whether set in the constructor or loaded by a read,
''' decides which row is written. Reads go through Read and Load_Record and leave "OK" or "NF" in
''' rc. Delete removes the row and then logs it in seltaren_cancellazioni.
''' </summary>
Public Class Record_tab_aggiornamento_banche_dati
    Inherits SerializableData


    Public rowguid As Guid
    Public tipo_banca_dati As tipiBancaDati
    Public ultimo_aggiornamento As DateTime
    Public versione As String
    Public codice_regione As String
    <Xml.Serialization.XmlIgnore()> Public Const tableName As String = "tab_aggiornamento_banche_dati"
    <Xml.Serialization.XmlIgnore()> Public rc As String

    ''' <summary>
    ''' Every shared property builds a new instance, so two values of the same kind are different
    ''' objects. They should be compared through Value, which is the text stored in the column.
    ''' </summary>
    Public Class tipiBancaDati
        Private _Value As String

        ''' <summary>
        ''' The constructor is private, so instances come only from the shared properties below.
        ''' </summary>
        Private Sub New(value As String)
            Me.Value = value
        End Sub
        Public Property Value As String
            Get
                Return _Value
            End Get
            Set(value As String)
                _Value = value
            End Set
        End Property
        Public Shared ReadOnly Property undefined() As tipiBancaDati
            Get
                Return New tipiBancaDati("unknown")
            End Get
        End Property
        Public Shared ReadOnly Property categorie_statistiche() As tipiBancaDati
            Get
                Return New tipiBancaDati("categorieStatistiche")
            End Get
        End Property

        Public Shared ReadOnly Property esenzioni() As tipiBancaDati
            Get
                Return New tipiBancaDati("ET")
            End Get
        End Property
        Public Shared ReadOnly Property prestazioni() As tipiBancaDati
            Get
                Return New tipiBancaDati("PS")
            End Get
        End Property
        Public Shared ReadOnly Property tabelle_ippocrate() As tipiBancaDati
            Get
                Return New tipiBancaDati("TB")
            End Get
        End Property
    End Class

    Public Function clone(ByVal DB As SQL) As Record_tab_aggiornamento_banche_dati
        Return shallowCopy()
    End Function

    ''' <summary>
    ''' Each new instance gets a random rowguid. A record that is saved without first being read
    ''' therefore creates its own row instead of replacing an existing one.
    ''' </summary>
    Public Sub New()
        rowguid = Guid.NewGuid()
        tipo_banca_dati = tipiBancaDati.undefined
        ultimo_aggiornamento = #1/1/1800#
        codice_regione = ""
        versione = ""
        rc = "NF"
    End Sub

    Public Function Insert(ByRef DB As SQL) As String
        Dim dw As myDataView = Nothing

        Dim sql As String = getUpsertQuery(DB)
        rc = DB.execCommand_SQL(sql)

        Return rc
    End Function
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim sql As String = getUpsertQuery(DB)
        rc = DB.execCommand_SQL(sql)
        Return rc
    End Function

    Public Function Update(ByRef DB As SQL) As String
        Dim dw As myDataView = Nothing
        rc = UpdateNet(DB)
        Return rc
    End Function

    Public Function UpdateNet(ByRef DB As SQL) As String
        Dim sql As String = getUpsertQuery(DB)
        rc = DB.execCommand_SQL(sql)
        Return rc
    End Function

    ''' <summary>
    ''' codice_regione is written to the column named regione. Every value is formatted by
    ''' ValidateData before it is passed to the builder.
    ''' </summary>
    Private Function getUpsertQuery(ByVal DB As SQL) As String
        Dim qb As New query_builder

        qb.campi.Add("rowguid", ValidateData.SQLGuid(rowguid))
        qb.campi.Add("regione", ValidateData.SQLString(codice_regione, 0, True))
        qb.campi.Add("tipo_banca_dati", ValidateData.SQLString(tipo_banca_dati.Value, 0, True))
        qb.campi.Add("ultimo_aggiornamento", ValidateData.SQLDateTime(ultimo_aggiornamento))
        qb.campi.Add("versione", ValidateData.SQLString(versione, 0, True))
        Return qb.upsertQuery(tableName, "", False)
    End Function

    ''' <summary>
    ''' The deletion is logged only if the DELETE returned "OK". The log row records tipo_canc, the
    ''' current time and the active user's codice fiscale, and its rc is what the method returns.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String
        Dim sql As String = "DELETE FROM tab_aggiornamento_banche_dati" & _
            " WHERE rowguid = '" & Me.rowguid.ToString & "'"

        rc = DB.execCommand_SQL(sql)
        If rc <> "OK" Then
            Return rc
        Else
            sql = "INSERT seltaren_cancellazioni " & _
                   "(tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) " & _
                    "VALUES(" & _
                    ValidateData.SQLString(tableName, 0, True) & "," & _
                    ValidateData.SQLGuid(rowguid) & "," & _
                    ValidateData.SQLDateTime(Now) & "," & _
                    ValidateData.SQLString(GB.UtenteAttivo.codice_fiscale, 0, True) & "," & _
                    ValidateData.SQLString(tipo_canc, 0, True) & _
                    ")"
            rc = DB.execCommand_SQL(sql)
            Return rc
        End If
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String
        Dim sql As String = _
            "SELECT * FROM tab_aggiornamento_banche_dati WHERE" & _
                " rowguid = '" & _rowguid.ToString & "'"

        rc = Read(sql, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Matches on the kind code alone. If several rows share it, for example one per region, Read
    ''' loads only the first.
    ''' </summary>
    Public Function ReadByTipoBancaDati(ByVal tipoBancaDati As tipiBancaDati, ByRef DB As SQL) As String
        Dim sql As String = _
            "SELECT * FROM tab_aggiornamento_banche_dati WHERE" & _
                " tipo_banca_dati = " & ValidateData.SQLString(tipoBancaDati.Value, 0, True)

        rc = Read(sql, DB)
        Return rc
    End Function
    ''' <summary>
    ''' The query goes through getViewLocal, unlike Record_Settings, which reads through getView.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getViewLocal(strSQL, tableName, Dw)
        If rc <> "OK" Then
            Return rc
        Else
            If Dw.Count > 0 Then
                rc = Load_Record(Dw)
            Else
                rc = "NF"
            End If
            Return rc
        End If


    End Function
    ''' <summary>
    ''' This always loads row 0 of the view. An empty view sets "NF" without clearing the fields.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView) As String
        If Dw.Count > 0 Then
            With Me
                .rowguid = CType(Dw(0)("rowguid"), Guid)
                .codice_regione = Dw.getStringValue(0, "regione", True)
                ' A fresh instance is taken before its Value is set, so records that share the
                ' previous instance (for example through clone) are not affected.
                .tipo_banca_dati = tipiBancaDati.undefined
                .tipo_banca_dati.Value = Dw.getStringValue(0, "tipo_banca_dati", True)
                .ultimo_aggiornamento = Dw.getDateTimeValue(0, "ultimo_aggiornamento")
                .versione = Dw.getStringValue(0, "versione", True)
                .rc = "OK"
            End With
        Else
            rc = "NF"
        End If
        Return rc
    End Function

End Class

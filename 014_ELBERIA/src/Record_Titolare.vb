' Maps rows of seltaren_titolare, holding timbro settings plus titolare_archivio, to an object
' that can be kept in the database or in an XML file. The rowguid comes from
' SQL.vguid(tipo_record) in Insert, InsertNet and ReadByTipo, so each tipo_record value identifies
' a single row. ReadByTipo can create that row when it is missing on a local archive. The four
' timbro fields go through code just before UpdateNet builds its SQL and before Save writes the
' file, and they go through decode right after. Load_Record and Load decode them after reading, so
' the object holds plain values between calls. Inserts write a skeleton row and then rely on
' UpdateNet for the remaining columns.
Imports System.Xml.Serialization
Public Class Record_Titolare
    Inherits SerializableData
    Implements INetRecord

    ''' <summary>
    ''' Marked XmlIgnore so it is never written to the file; Load and Save each assign a new
    ''' Security before decoding or encoding.
    ''' </summary>
    <XmlIgnore()>
    Public mySec As Security


    'Const
    Public Const TableName As String = "seltaren_titolare"
    'proprietà dell'update
    Public Property rowguid As Guid Implements INetRecord.rowguid
    Public Property tipo_record As String
    Public Property timbro_definizione As String
    Public Property timbro_cooked As String
    Public Property timbro_nome As String
    Public Property timbro_autorizza_uso As String
    Public Property titolare_archivio As String
    Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property ultima_sincronizzazione As DateTime Implements INetRecord.ultima_sincronizzazione
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName
#Region "funzioni generiche"
    <XmlIgnore()>
    Public Property rc As String Implements INetRecord.rc
    ''' <summary>
    ''' Only the four timbro fields are encoded; tipo_record, titolare_archivio and the stamps stay
    ''' as they are.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        timbro_cooked = mySec.code(timbro_cooked, True)
        timbro_autorizza_uso = mySec.code(timbro_autorizza_uso, True)
        timbro_definizione = mySec.code(timbro_definizione, True)
        timbro_nome = mySec.code(timbro_nome, True)

    End Sub
    Public Sub decode() Implements INetRecord.decode
        timbro_cooked = mySec.decode(timbro_cooked, True)
        timbro_autorizza_uso = mySec.decode(timbro_autorizza_uso, True)
        timbro_definizione = mySec.decode(timbro_definizione, True)
        timbro_nome = mySec.decode(timbro_nome, True)

    End Sub
#End Region

    ''' <summary>
    ''' Defaults give a row of type "timbro" with timbro_autorizza_uso "N", empty timbro text, both
    ''' stamps set to now, and rc "NF".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mySec = New Security
        rowguid = System.Guid.NewGuid()
        timbro_autorizza_uso = "N"
        timbro_cooked = ""
        timbro_definizione = ""
        timbro_nome = ""
        tipo_record = "timbro"
        titolare_archivio = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = "01/01/1800"
        rc = "NF"
    End Sub
    ''' <summary>
    ''' The rowguid is replaced by the value derived from tipo_record, so any rowguid set beforehand
    ''' is discarded. inserimento_medico is set to the current user whether or not it was empty. If
    ''' the skeleton INSERT succeeds, Update writes the remaining columns.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        If inserimento_medico = "" Then
            inserimento_medico = DB.CodiceFiscaleUtente
        End If
        Me.rowguid = SQL.vguid(tipo_record)
        Me.inserimento_data = Now
        Me.inserimento_medico = DB.CodiceFiscaleUtente
        Dim StrSQL As String = "INSERT " & TableName & " (rowguid, tipo_record, inserimento_data, inserimento_medico) VALUES (" & SQLGuid(rowguid) & "," & SQLString(tipo_record) & "," & SQLDateTime(inserimento_data) & "," & SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(StrSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Me.Update(DB)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Same skeleton INSERT as Insert, but it goes straight to UpdateNet, so aggiornamento_data and
    ''' aggiornamento_medico keep the values already on the object.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Me.rowguid = SQL.vguid(tipo_record)
        Me.inserimento_data = Now
        Me.inserimento_medico = DB.CodiceFiscaleUtente
        Dim StrSQL As String = "INSERT " & TableName & " (rowguid, tipo_record, inserimento_data, inserimento_medico) VALUES(" & SQLGuid(rowguid) & "," & SQLString(tipo_record) & "," & SQLDateTime(inserimento_data) & "," & SQLString(inserimento_medico) & ")"
        rc = DB.ExecCommand(StrSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Me.UpdateNet(DB, False)
            Return rc
        End If
    End Function
    ''' <summary>
    ''' Stamps the current time and user, then runs the UPDATE with return_script False.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        Me.aggiornamento_data = Now
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = Me.UpdateNet(DB, False)
        Return rc
    End Function
    ''' <summary>
    ''' Nothing is logged here. The property timbro_autorizza_uso is stored in the column
    ''' timbro_autorizza, the same column Load_Record reads it back from. token_postazione is always
    ''' reset to an empty string.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional return_script As Boolean = False) As String
        Dim more As String = ""
        If DB.Archivio_Rete <> "" Then
            more = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        ' Here the timbro fields are encoded on every update, not only on a network archive. They
        ' are decoded after execution, or before the script is returned.
        Me.code()
        Dim StrSQL As String
        StrSQL = "UPDATE " & TableName & " set "
        ' Setting rowguid to its own value changes nothing; the row is still chosen by the WHERE
        ' clause.
        StrSQL += "rowguid = " & ValidateData.SQLGuid(rowguid)
        StrSQL += ",tipo_record = " & ValidateData.SQLString(tipo_record)
        StrSQL += ",timbro_cooked = " & ValidateData.SQLString(timbro_cooked)
        StrSQL += ",timbro_autorizza = " & ValidateData.SQLString(timbro_autorizza_uso)
        StrSQL += ",timbro_definizione = " & ValidateData.SQLString(timbro_definizione)
        StrSQL += ",timbro_nome = " & ValidateData.SQLString(timbro_nome)
        StrSQL += ",titolare_archivio = " & ValidateData.SQLString(titolare_archivio)
        StrSQL += ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data)
        StrSQL += ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico)
        StrSQL += ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data)
        StrSQL += ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico)
        StrSQL += ",token_postazione = ''" & more & " WHERE rowguid = '{" & rowguid.ToString & "}'"

        If return_script Then
            Me.decode()
            Return StrSQL & ";"
        Else
            rc = DB.ExecCommand(StrSQL)
            Me.decode()
            Return rc
        End If
    End Function
    ''' <summary>
    ''' The stamps are not stored in seltaren_titolare; they only become the time and user of the
    ''' seltaren_cancellazioni entry, which is written only after the DELETE returned "OK". The
    ''' returned rc comes from that INSERT.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Me.aggiornamento_data = Now()
        Me.aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim StrSQL As String = "DELETE FROM " & TableName & "  WHERE rowguid = '{" & rowguid.ToString() & "}'"
        rc = DB.ExecCommand(StrSQL)
        If rc <> "OK" Then
            Return rc
        Else
            StrSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES (" & SQLString(TableName) & "," & SQLGuid(rowguid) & "," & SQLDateTime(aggiornamento_data) & "," & SQLString(aggiornamento_medico) & "," & SQLString(tipo_canc) & ")"
            rc = DB.ExecCommand(StrSQL)
            Return rc
        End If
    End Function

    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim StrSQL As String = "SELECT * FROM " & TableName & " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Me.Read(StrSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Looks up the derived rowguid. Example: on a local archive with no row for "timbro",
    ''' ReadByTipo("timbro", DB, True) reads "NF", sets tipo_record and calls Insert. Insert derives
    ''' the same rowguid, so a later call finds the row. The new row takes whatever timbro values
    ''' the object already holds, because a failed read loads nothing. On a network archive the "NF"
    ''' is returned as is.
    ''' </summary>
    Public Function ReadByTipo(tipo_record As String, ByRef DB As SQL, Optional insert_if_missing As Boolean = False) As String
        Dim StrSQL As String = "SELECT * FROM " & TableName & " WHERE rowguid = '{" & SQL.vguid(tipo_record).ToString & "}'"
        rc = Me.Read(StrSQL, DB)
        If insert_if_missing And rc = "NF" And DB.Archivio_Rete = "" Then
            Me.tipo_record = tipo_record
            rc = Me.Insert(DB)
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Returns the rc from getView unchanged when it is not "OK", "NF" for an empty view, and
    ''' otherwise the result of loading row 0.
    ''' </summary>
    Private Overloads Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        Else
            If Dw.Count > 0 Then
                rc = Me.Load_Record(Dw, DB)
            Else
                rc = "NF"
            End If
            Return rc
        End If
    End Function

    ''' <summary>
    ''' The file holds encoded timbro fields, as written by Save, so the loaded record gets a new
    ''' Security and is decoded before it is returned.
    ''' </summary>
    Public Overloads Function Load(fileName As String, newType As Type, ByRef errorMessage As String) As Object
        Dim newRecord As Record_Titolare = CType(MyBase.Load(fileName, newType, errorMessage), Record_Titolare)
        newRecord.mySec = New Security
        newRecord.decode()
        Return newRecord
    End Function

    ''' <summary>
    ''' Encodes, writes the file through the base Save with its third argument True, and decodes
    ''' again, leaving this object in plain form. The local rc hides the property, so the property
    ''' is not changed by Save.
    ''' </summary>
    Public Overloads Function Save(fileName As String, Optional ignoredItems As XmlAttributeOverrides = Nothing) As String
        mySec = New Security
        Me.code()
        Dim rc As String = MyBase.Save(fileName, ignoredItems, True)
        Me.decode()
        Return rc
    End Function


    'carica il primo record della collezione
    Public Function Load_Record(Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        ' Unlike Record_Testi, decoding here does not depend on Archivio_Rete, matching UpdateNet,
        ' which encodes on every write.
        If Dw.Count > 0 Then
            Me.rowguid = Dw.Item(riga)("rowguid")
            Me.tipo_record = Dw.Item(riga)("tipo_record")
            Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico")
            Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico")
            Me.timbro_cooked = Dw.getStringValue(riga, "timbro_cooked")
            ' The column name differs from the property: timbro_autorizza feeds
            ' timbro_autorizza_uso.
            Me.timbro_autorizza_uso = Dw.getStringValue(riga, "timbro_autorizza")
            Me.timbro_definizione = Dw.getStringValue(riga, "timbro_definizione")
            Me.timbro_nome = Dw.getStringValue(riga, "timbro_nome")
            Me.titolare_archivio = Dw.getStringValue(riga, "titolare_archivio")
            Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            Me.decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    Public Function clone() As Object Implements INetRecord.clone
        ' Shallow copy: the public mySec reference is shared between the original and the clone.
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Public wrapper around InsertNet(DB).
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String
        Return Me.InsertNet(DB)
    End Function

    ''' <summary>
    ''' INetRecord.InsertNet reaches the insert through this private member, which passes through
    ''' iInsertNet to InsertNet.
    ''' </summary>
    Private Function iInsertNet1(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return Me.iInsertNet(DB)
    End Function

    ''' <summary>
    ''' Interface entry point; always runs the UPDATE instead of returning the script.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function

End Class

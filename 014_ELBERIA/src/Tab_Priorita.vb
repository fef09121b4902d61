''' <summary>
''' Builds the list of priority choices as a description/code table, filtered by a flag set of
''' allowed priorities. The parameterless constructor forwards all four priority flags, so it lists
''' every priority. The main constructor tests each flag with a bitwise And and appends rows in the
''' fixed order U, B, D, P, however the flags were combined. When GB.obj_Titolare.isEmilia is true
''' it uses descriptions that state a time window, and plain words otherwise.
''' </summary>
Public Class Tab_Priorita

    Public myDataSet As DataSet
    Public myDataTable As DataTable

    ''' <summary>
    ''' Shared column names that callers can use for the value and display columns. They match the
    ''' names added in the constructor, and because they are shared and writable, changing one
    ''' affects every instance.
    ''' </summary>
    Public Shared valueField As String = "priorita"
    Public Shared descriptionField As String = "descrizione"

    Public Sub New()
        Me.New([Global].DFDenums.enListaPrioritaUtilizzabile.Programmata Or [Global].DFDenums.enListaPrioritaUtilizzabile.Breve Or [Global].DFDenums.enListaPrioritaUtilizzabile.Differita Or [Global].DFDenums.enListaPrioritaUtilizzabile.Urgente)
    End Sub

    Public Sub New(ByVal prioritaConsentite As [Global].DFDenums.enListaPrioritaUtilizzabile)
        MyBase.New()

        myDataSet = New DataSet("tab_priorita")
        myDataTable = New DataTable("tab_priorita")

        With myDataTable.Columns
            .Add(New DataColumn("descrizione", GetType(String)))
            .Add(New DataColumn("priorita", GetType(String)))
        End With

        myDataSet.Tables.Add(myDataTable)

        ' When the Nessuna bit is set, the table keeps its columns but gets no rows, not even the
        ' blank one.
        If (prioritaConsentite And [Global].DFDenums.enListaPrioritaUtilizzabile.Nessuna) <> 0 Then
            Return
        End If
        ' Blank first row; the codes below are the same in both branches, and only the
        ' descriptions differ.
        myDataTable.Rows.Add(New Object() {"", ""})
        If GB.obj_Titolare.isEmilia Then
            ' Example: passing Urgente Or Breve gives three rows, in this order: blank, U, B.
            If (prioritaConsentite And [Global].DFDenums.enListaPrioritaUtilizzabile.Urgente) <> 0 Then
                myDataTable.Rows.Add(New Object() {"U (entro 72 h)", "U"})
            End If
            If (prioritaConsentite And [Global].DFDenums.enListaPrioritaUtilizzabile.Breve) <> 0 Then
                myDataTable.Rows.Add(New Object() {"B (entro 10 gg)", "B"})
            End If
            If (prioritaConsentite And [Global].DFDenums.enListaPrioritaUtilizzabile.Differita) <> 0 Then
                myDataTable.Rows.Add(New Object() {"D (entro 30/60 gg)", "D"})
            End If
            If (prioritaConsentite And [Global].DFDenums.enListaPrioritaUtilizzabile.Programmata) <> 0 Then
                myDataTable.Rows.Add(New Object() {"P (entro 120 gg)", "P"})
            End If
        Else
            If (prioritaConsentite And [Global].DFDenums.enListaPrioritaUtilizzabile.Urgente) <> 0 Then
                myDataTable.Rows.Add(New Object() {"Urgente", "U"})
            End If
            If (prioritaConsentite And [Global].DFDenums.enListaPrioritaUtilizzabile.Breve) <> 0 Then
                myDataTable.Rows.Add(New Object() {"Breve", "B"})
            End If
            If (prioritaConsentite And [Global].DFDenums.enListaPrioritaUtilizzabile.Differita) <> 0 Then
                myDataTable.Rows.Add(New Object() {"Differita", "D"})
            End If
            If (prioritaConsentite And [Global].DFDenums.enListaPrioritaUtilizzabile.Programmata) <> 0 Then
                myDataTable.Rows.Add(New Object() {"Programmata", "P"})
            End If
        End If


        If myDataTable.Rows.Count = 0 Then
            myDataTable.Rows.Clear()
        End If

    End Sub

End Class

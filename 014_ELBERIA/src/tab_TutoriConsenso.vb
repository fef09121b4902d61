''' <summary>
''' Holds a fixed two-column table of consent cases, codice and tipo, as a class that is itself the
''' DataTable. Tipi_cancellazioni declares only an empty constructor.
''' </summary>
Public Class Tab_TutoriConsenso
    Inherits DataTable

    Sub New()
        MyBase.New()
        Me.TableName = "tab_TutoriConsenso"
        Dim column_codice As New DataColumn("codice", Type.GetType("System.String"))
        Me.Columns.Add(column_codice)
        Dim column_tipo As New DataColumn("tipo", Type.GetType("System.String"))
        Me.Columns.Add(column_tipo)
        ' Row 0 is blank in both columns.
        Me.Rows.Add(New Object() {"", ""})
        Me.Rows.Add(New Object() {"1", "dall'unico genitore affidatario"})
        Me.Rows.Add(New Object() {"2", "in ambito di affido condiviso"})
    End Sub
End Class


Public Class Tipi_cancellazioni
    Sub New()

    End Sub

End Class

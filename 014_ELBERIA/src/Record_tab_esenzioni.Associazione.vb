''' <summary>
''' The rest of Record_tab_esenzioni.
''' </summary>
Partial Public Class Record_tab_esenzioni

    ''' <summary>
    ''' The code the definition associates with kind t, as the default property Codice_Alias reads it.
    ''' </summary>
    Public Function Associazione_Generica(ByVal t As EnumTipoAssociazioneEsenzione) As String
        Return Me(t)
    End Function

End Class

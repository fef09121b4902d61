' Holds the key/value attributes of a prescription's statistical category. It converts them to and
' from ISO-8859-1 XML text with a root element and one add element per entry, each carrying key
' and value attributes. The attributi_xml property is the bridge between the two forms: reading it
' serializes items, and writing it parses text back into items.
Imports System.Xml.Serialization

Public Partial Class nuovaPrescrizione

<XmlRoot(ElementName:="root", Namespace:="")> _
Public Class attributi_categoria_statistica
    Inherits SerializableData

    <XmlElement(ElementName:="add")> _
    Public Property items As List(Of attributo_categoria_statistica)

    Public Sub New()
        Me.items = New List(Of attributo_categoria_statistica)
    End Sub
    Public Sub New(ByVal listaAttributi As List(Of attributo_categoria_statistica))
        Me.items = New List(Of attributo_categoria_statistica)
        Me.items = listaAttributi
    End Sub

    <XmlIgnore()> _
    Public Property attributi_xml As String
        Get
            ' An empty list gives an empty string rather than an empty root element. A
            ' serialization error is logged and also gives an empty string, so an empty result
            ' means either no entries or a logged failure.
            Try
                If Me.items.Count > 0 Then
                    Dim attributi As New attributi_categoria_statistica(Me.items)
                    Dim xns As New System.Xml.Serialization.XmlSerializerNamespaces()
                    ' Mapping the empty prefix to the empty namespace keeps the default xmlns
                    ' declarations off the root element.
                    xns.Add("", "")
                    Return attributi.SaveToMemoryStringEncodingNew(System.Text.Encoding.GetEncoding("ISO-8859-1"), Nothing, xns, vbTab, True, False)
                Else
                    Return ""
                End If
            Catch ex As Exception
                LogApplicativo.Error("errore durante la serializzazione degli attributi in nuovaPrescrizione.attributi_categoria_statistica.attributi_xml(get)", ex)
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                ' An empty string resets items to a new empty list, as a parse failure does, so
                ' the getter then returns an empty string.
                If value <> "" Then
                    Dim attributi As New attributi_categoria_statistica(Me.items)
                    attributi = attributi.LoadFromMemoryStringEncoding(value, GetType(attributi_categoria_statistica), "ISO-8859-1")
                    Me.items = attributi.items
                Else
                    Me.items = New List(Of attributo_categoria_statistica)
                End If
            Catch ex As Exception
                LogApplicativo.Error("errore durante la deserializzazione degli attributi in nuovaPrescrizione.attributi_categoria_statistica.attributi_xml(set)", ex)
                Me.items = New List(Of attributo_categoria_statistica)
            End Try
        End Set
    End Property

End Class

Public Class attributo_categoria_statistica
    Inherits SerializableData

    <XmlAttribute(AttributeName:="key")> _
    Public Property chiave As String

    <XmlAttribute(AttributeName:="value")> _
    Public Property valore As String

    Public Sub New()

    End Sub
    Public Sub New(ByVal codice As String, ByVal descrizione As String)
        Me.New()
        Me.chiave = codice
        Me.valore = descrizione
    End Sub

End Class
End Class

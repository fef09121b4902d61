' Dictionary that XmlSerializer can read and write, storing each entry as an item element holding
' a key element and a value element, each serialized by its own type's XmlSerializer. WriteXml and
' ReadXml use the same layout, so the output of one is input for the other.
Option Strict On
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
<XmlRootAttribute("dictionary")> _
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements IXmlSerializable

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Overridable Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        Dim keySerializer As New XmlSerializer(GetType(TKey))
        Dim valueSerializer As New XmlSerializer(GetType(TValue))

        ' An empty <dictionary/> has no end tag, so once the reader is past it there is nothing
        ' more to consume.
        Dim wasEmpty As Boolean = reader.IsEmptyElement
        reader.Read()

        If wasEmpty Then
            Return
        End If

        ' Loops until the dictionary's end tag; MyBase.Add throws on a duplicate key, so a
        ' repeated key in the XML fails the read.
        While (reader.NodeType <> XmlNodeType.EndElement)
            reader.ReadStartElement("item")
            reader.ReadStartElement("key")
            Dim key As TKey = CType(keySerializer.Deserialize(reader), TKey)
            reader.ReadEndElement()
            reader.ReadStartElement("value")
            Dim value As TValue = CType(valueSerializer.Deserialize(reader), TValue)
            reader.ReadEndElement()
            MyBase.Add(key, value)
            reader.ReadEndElement()
            reader.MoveToContent()
        End While

        reader.ReadEndElement()
    End Sub

    Public Overridable Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        Dim keySerializer As New XmlSerializer(GetType(TKey))
        Dim valueSerializer As New XmlSerializer(GetType(TValue))

        ' Example: entry 1 → "a" in a SerializableDictionary(Of Integer, String) is written as
        ' <item><key><int>1</int></key><value><string>a</string></value></item>.
        For Each key As TKey In MyBase.Keys
            Dim value As TValue = MyBase.Item(key)

            writer.WriteStartElement("item")
            writer.WriteStartElement("key")
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()
            writer.WriteStartElement("value")
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()
            writer.WriteEndElement()
        Next
    End Sub

End Class

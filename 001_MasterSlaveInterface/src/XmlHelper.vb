' Converts objects to and from XML text with XmlSerializer, and reads the text of a string's root
' element; the methods share no state.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Public Class XmlHelper

    Public Function XmlDeserializeFromString(Of T)(ByVal objectData As String) As T
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(T))

        Dim result As T
        Using reader As TextReader = New StringReader(objectData)
            result = CType(serializer.Deserialize(reader), T)
        End Using

        Return result
    End Function

    Function XmlReadContent(ByVal objectData As String) As String

        Dim v_reader As XmlReader
        v_reader = XmlReader.Create(New StringReader(objectData))
        ' MoveToContent skips the declaration and whitespace, so the next call reads the root
        ' element, which must hold only text.
        v_reader.MoveToContent()
        Return v_reader.ReadElementContentAsString

    End Function

    Public Function XmlSerialize(ByVal Data As Object) As String
        Dim xmlSerial As XmlSerializer
        Using xmlString As StringWriter = New StringWriter
            ' Uses the runtime type, so a derived object serializes as itself; Nothing throws
            ' here.
            xmlSerial = New XmlSerializer(Data.GetType)
            xmlSerial.Serialize(xmlString, Data)
            Return xmlString.ToString
        End Using
    End Function
End Class

Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Public Module Serialization
    Public Function DeserializeObject(ByVal _Str As String, ByVal obj As Object) As Object
        Dim _obj As Object
        'create text reader that reads from memeory for encoding the xml string text
        Using reader = New StreamReader(New MemoryStream(Encoding.UTF8.GetBytes(_Str)))
            'create serializer based on the a blank entry class obj
            Dim xmlSerializer = New XmlSerializer(obj.GetType)
            'deserialize the string text into a blank entry list, reader is converted into the type needed automatically
            _obj = xmlSerializer.Deserialize(reader)
            reader.Close()
        End Using
        'return list
        Return _obj
    End Function
    Public Function SerializeObject(ByVal obj As Object) As String
        Dim xmlSerializer As XmlSerializer = New XmlSerializer(obj.GetType)

        Dim textWriter = New StringWriter()
        xmlSerializer.Serialize(textWriter, obj)
        Return textWriter.ToString

    End Function

    Public Function DeserializeObjectAsync(Of T)(xml As String) As Task(Of T)
        Using reader As New StringReader(xml)
            Using xmlReader As XmlReader = XmlReader.Create(reader)
                Dim serializer As New DataContractSerializer(GetType(T))
                Return Task.FromResult(CType(serializer.ReadObject(xmlReader), T))
            End Using
        End Using
    End Function

    Public Function SerializeObjectAsync(obj As Object) As Task(Of String)
        Using stream As New MemoryStream()
            Using reader As New StreamReader(stream)
                Dim serializer As New DataContractSerializer(obj.GetType())
                serializer.WriteObject(stream, obj)
                stream.Position = 0
                Return Task.FromResult(reader.ReadToEnd())
            End Using
        End Using
    End Function
End Module

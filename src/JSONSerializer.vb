''' <summary>
''' Converts instances of a reference type to and from UTF-8 JSON text with
''' DataContractJsonSerializer. Only the shared methods can be used, since the constructor is
''' private.
''' </summary>
Public Class JSONSerializer(Of TType As Class)
    Private Sub New()
    End Sub
    Public Shared Function Serialize(ByVal instance As TType) As String
        Dim serializer = New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(TType))

        Using stream = New System.IO.MemoryStream()
            serializer.WriteObject(stream, instance)
            Return System.Text.Encoding.UTF8.GetString(stream.ToArray())
        End Using
    End Function

    Public Shared Function DeSerialize(ByVal json As String) As TType
        Using stream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(json))
            Dim serializer = New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(TType))
            ' TryCast yields Nothing rather than throwing when the result is not a TType.
            Return TryCast(serializer.ReadObject(stream), TType)
        End Using
    End Function

End Class

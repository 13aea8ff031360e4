' Stand-in for the instrument software: it reads a run file (the CalculationContext as JSON),
' hands it to the plug-in through ICalculator and prints the ResultContext as JSON.

Module Program
    Sub Main(args As String())
        Dim context = JsonConvert.DeserializeObject(Of CalculationContext)(IO.File.ReadAllText(args(0)), New HostValueConverter())
        Dim plugin As ICalculator = New Calculator.Calculator()
        Console.WriteLine(JsonConvert.SerializeObject(plugin.Calculate(context), Formatting.Indented, New StringEnumConverter()))
    End Sub
End Module

''' <summary>
''' Reads an Object value as the host hands it to the plug-in: a number as a number
''' (Infinity and NaN included), an array as a Double() and an object as a
''' Dictionary(Of String, Object).
''' </summary>
Class HostValueConverter
    Inherits JsonConverter

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return objectType Is GetType(Object)
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Return ToHostValue(JToken.Load(reader))
    End Function

    Private Shared Function ToHostValue(token As JToken) As Object
        Select Case token.Type
            Case JTokenType.Array
                Return token.ToObject(Of Double())()
            Case JTokenType.Object
                Return CType(token, JObject).Properties().ToDictionary(Function(p) p.Name, Function(p) ToHostValue(p.Value))
            Case Else
                Return CType(token, JValue).Value
        End Select
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        Throw New NotSupportedException()
    End Sub
End Class

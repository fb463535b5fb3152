' Stand-in for JsonFx's JsonReader and JsonWriter (not served by any registry). Both hand the work
' on to Newtonsoft.Json. Read gives an ExpandoObject for a JSON object, an Object() for an array
' and plain values (Integer where a whole number fits) otherwise; Write serialises objects'
' public fields and properties, dictionaries, ExpandoObject and lists (DBNull as null).
Imports System.Dynamic
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace JsonFx.Json
    Public Class JsonReader
        Public Function Read(ByVal Json As String) As Object
            Dim Settings As New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}
            Return ToPlain(JsonConvert.DeserializeObject(Of JToken)(Json, Settings))
        End Function

        Private Shared Function ToPlain(ByVal Token As JToken) As Object
            Select Case Token.Type
                Case JTokenType.Object
                    Dim Result As IDictionary(Of String, Object) = New ExpandoObject()
                    For Each Prop As JProperty In CType(Token, JObject).Properties()
                        Result(Prop.Name) = ToPlain(Prop.Value)
                    Next
                    Return Result
                Case JTokenType.Array
                    Return Token.Select(Function(Item) ToPlain(Item)).ToArray()
                Case JTokenType.Integer
                    Dim Value As Object = CType(Token, JValue).Value
                    If TypeOf Value Is Long AndAlso CLng(Value) >= Integer.MinValue AndAlso CLng(Value) <= Integer.MaxValue Then Return CInt(Value)
                    Return Value
                Case Else
                    Return CType(Token, JValue).Value
            End Select
        End Function
    End Class

    Public Class JsonWriter
        Public Function Write(ByVal Value As Object) As String
            Return JsonConvert.SerializeObject(Value)
        End Function
    End Class
End Namespace

' Describes tools that can be offered to a chat model in OpenAI function-calling form, and the
' outcome of judging how dangerous a call is. A PCLXToolDefinition pairs a name, description and
' JSON parameter schema with risk flags and an Execute delegate that takes the arguments object
' and returns result text. ToSchema wraps only the name, description and parameters.
Imports Newtonsoft.Json.Linq

''' <summary>工具定义。</summary>
Public Class PCLXToolDefinition
    Public Property Name As String
    Public Property Description As String
    Public Property Parameters As JObject
    Public Property HighRisk As Boolean = False
    Public Property DangerHint As String = ""

    ''' <summary>执行工具。传入参数 JObject，返回结果文本。</summary>
    Public Property Execute As Func(Of JObject, String)

    ''' <summary>生成 OpenAI function calling 格式的 JSON。</summary>
    Public Function ToSchema() As JObject
        Return New JObject From {
            New JProperty("type", "function"),
            New JProperty("function", New JObject From {
                New JProperty("name", Name),
                New JProperty("description", Description),
                New JProperty("parameters", Parameters)
            })
        }
    End Function
End Class

''' <summary>工具危险分析结果。</summary>
Public Class PCLXToolDanger
    ''' <summary>
    ''' The defaults describe a call that is neither forbidden nor high risk, with empty texts.
    ''' </summary>
    Public Property IsForbidden As Boolean = False
    Public Property ForbiddenReason As String = ""
    Public Property IsHighRisk As Boolean = False
    Public Property Summary As String = ""
End Class

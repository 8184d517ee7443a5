' Converts PurchaseStrategy objects to and from JSON text. ToJson picks one of two shared option
' sets (indented or compact), and ToSchemaJson reuses the compact output, removes four state keys
' and re-indents it. Parse reads the text into a JsonNode tree, turns numeric and boolean
' condition values into strings, binds the tree to PurchaseStrategy and then calls Normalize on
' it. After Parse, every list and nested object on the result is non-null and the key strings are
' trimmed.
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports System.Text.Encodings.Web

Namespace Strategies

    ''' <summary>買い方JSONの入出力(System.Text.Json・見やすい整形出力)</summary>
    Public Module StrategyJson

        ''' <summary>読込ポリシー(Lenient): 知らないキーは無視、欠けたキーは既定値。</summary>
        Private ReadOnly Options As JsonSerializerOptions = CreateOptions(True)
        ''' <summary>
        ''' This has the same settings as Options except that WriteIndented is off. It gives
        ''' single-line output and the intermediate text inside ToSchemaJson.
        ''' </summary>
        Private ReadOnly CompactOptions As JsonSerializerOptions = CreateOptions(False)

        Private Function CreateOptions(indented As Boolean) As JsonSerializerOptions
            Return New JsonSerializerOptions() With {
                .WriteIndented = indented,
                .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
                .PropertyNameCaseInsensitive = True,
                .NumberHandling = JsonNumberHandling.AllowReadingFromString,
                .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
            }
        End Function

        ''' <summary>買い方全体のJSON文字列(既定で整形)</summary>
        Public Function ToJson(s As PurchaseStrategy, Optional indented As Boolean = True) As String
            Return JsonSerializer.Serialize(s, If(indented, Options, CompactOptions))
        End Function

        ''' <summary>スキーマJSON(enabled/test/createdAt/sourceTextキーを省いた整形JSON)</summary>
        Public Function ToSchemaJson(s As PurchaseStrategy) As String
            ' The strategy is serialized and then reparsed to get a mutable tree. Its keys are
            ' already camelCase, so the removals below use lower-camel names.
            Dim node = JsonNode.Parse(ToJson(s, False)).AsObject()
            node.Remove("enabled")
            node.Remove("test")
            node.Remove("createdAt")
            node.Remove("sourceText")
            Return node.ToJsonString(Options)
        End Function

        ''' <summary>JSON文字列から買い方オブジェクトへ。
        ''' 1) まずJsonNode(汎用木)に読む
        ''' 2) 条件の値を文字列化する
        ''' 3) 型付き(PurchaseStrategy)にdeserializeし、正規化して返す</summary>
        Public Function Parse(json As String) As PurchaseStrategy
            ' Null, empty and whitespace-only input fails here with a JsonException before any
            ' parsing starts.
            If String.IsNullOrWhiteSpace(json) Then Throw New JsonException("中身が空です。")
            ' 1) まず汎用木に:
            Dim node = JsonNode.Parse(json.TrimStart(ChrW(&HFEFF))) ' UTF-8 BOM除去
            ' The literal null parses to Nothing, and top-level arrays, strings or numbers are not
            ' objects, so all of these are rejected before binding.
            If node Is Nothing OrElse node.GetValueKind() <> JsonValueKind.Object Then
                Throw New JsonException("買い方の形になっていません。")
            End If
            ' 2) 条件の値を文字列化
            StringifyValues(node)
            ' 3) 型付き(PurchaseStrategy)に変換:
            Dim s = JsonSerializer.Deserialize(Of PurchaseStrategy)(node, Options)
            If s Is Nothing Then Throw New JsonException("買い方の形になっていません。")
            ' 4) 空/nullフィールドの正規化:
            s.Normalize()
            Return s
        End Function

        ''' <summary>
        ''' 条件("field"を持つオブジェクト)の"value"が数値・真偽値なら文字列化する。
        ''' </summary>
        Private Sub StringifyValues(node As JsonNode)
            If node Is Nothing Then Return
            Select Case node.GetValueKind()
                Case JsonValueKind.Object
                    Dim o = node.AsObject()

                    ' Any object that has a "field" key is treated as a condition, at any depth.
                    ' For example, "value":5.0 becomes "5.0" because ToJsonString keeps the
                    ' number's original text, true becomes "はい" and false becomes "いいえ". String
                    ' values and null values are left as they are.
                    If o.ContainsKey("field") Then
                        Dim v As JsonNode = Nothing
                        If o.TryGetPropertyValue("value", v) AndAlso v IsNot Nothing Then
                            Select Case v.GetValueKind()
                                Case JsonValueKind.Number
                                    o("value") = v.ToJsonString()
                                Case JsonValueKind.True
                                    o("value") = "はい"
                                Case JsonValueKind.False
                                    o("value") = "いいえ"
                            End Select
                        End If
                    End If

                    ' Every property is visited recursively, so conditions inside RaceFilters and
                    ' inside each horse set's Filter are all converted.
                    For Each kv In o.ToList()
                        StringifyValues(kv.Value)
                    Next
                Case JsonValueKind.Array
                    For Each el In node.AsArray()
                        StringifyValues(el)
                    Next
            End Select
        End Sub

    End Module

End Namespace

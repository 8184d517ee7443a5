' Builds CSV rows from string fields and appends them to files as UTF-8 with a byte order mark.
' Escape is applied by Line, and Line's output is the kind of row that AppendLine writes.
Imports System.IO
Imports System.Text

Namespace Infrastructure
''' <summary>
''' RFC4180 形式の CSV の共通入出力。UTF-8 BOM 付きで書き出す。
''' </summary>
Public Module CsvUtil
    Public ReadOnly Utf8Bom As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=True)

    ''' <summary>1フィールドをクォートする（カンマ/改行/引用符を含む場合のみクォート）。</summary>
    Public Function Escape(value As String) As String
        If value Is Nothing Then Return ""
        ' Quotes the field only when it contains a comma, quote, CR or LF, and doubles any inner
        ' quotes: a"b becomes "a""b". Nothing becomes an empty field.
        If value.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & value.Replace("""", """""") & """"
        End If
        Return value
    End Function

    ''' <summary>フィールド列を 1 行（末尾改行なし）にする。</summary>
    Public Function Line(values As IEnumerable(Of String)) As String
        Return String.Join(",", values.Select(AddressOf Escape))
    End Function

    ''' <summary>
    ''' 追記で行を確定する。新規作成時のみヘッダー行を書く。
    ''' StreamWriter を毎回閉じて末尾改行を確定する。
    ''' </summary>
    Public Sub AppendLine(path As String, header As String, row As String)
        Dim dir = System.IO.Path.GetDirectoryName(path)
        If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
        ' This is checked before the writer opens because opening in append mode creates the file,
        ' so the header goes only into a file's first write.
        Dim isNew = Not File.Exists(path)
        Using w As New StreamWriter(path, True, Utf8Bom)
            If isNew AndAlso header IsNot Nothing Then w.WriteLine(header)
            w.WriteLine(row)
        End Using
    End Sub
End Module
End Namespace

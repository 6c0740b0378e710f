' Builds CSV rows and appends them to files that are created with a header on first write. The
' encoding writes a UTF-8 byte-order mark.
Imports System.IO
Imports System.Text

Namespace Infrastructure
''' <summary>追記型CSV出力。UTF-8 BOM付き、ダブルクォートでエスケープ。</summary>
Public Module CsvUtil
    Public ReadOnly Utf8Bom As New UTF8Encoding(True)

    Public Function Escape(value As String) As String
        If value Is Nothing Then Return ""
        ' A field containing a comma, quote, CR or LF is quoted with inner quotes doubled, so a"b
        ' becomes "a""b". Null becomes an empty field.
        If value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return """" & value.Replace("""", """""") & """"
        Return value
    End Function

    Public Function Line(values As IEnumerable(Of String)) As String
        Return String.Join(",", values.Select(AddressOf Escape))
    End Function

    ''' <summary>ヘッダ付きCSVへ1行追記する。新規作成時のみヘッダを書く。</summary>
    Public Sub AppendLine(path As String, header As String, row As String)
        Dim dir = System.IO.Path.GetDirectoryName(path)
        If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
        ' The file's existence is checked before opening, so the header goes only into a new file.
        ' The row is written as given and should already be escaped, for example by Line.
        Dim fresh = Not File.Exists(path)
        Using w As New StreamWriter(path, True, Utf8Bom)
            If fresh AndAlso header IsNot Nothing Then w.WriteLine(header)
            w.WriteLine(row)
        End Using
    End Sub
End Module
End Namespace

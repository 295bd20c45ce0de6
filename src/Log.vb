Imports System.IO

''' <summary>
''' Appends one line per call to a text file in the given folder, named by the current date without
''' dashes.
''' </summary>
Public Class Log
    Public Sub writeLog(ByRef dir As String, ByRef msg As String)

        '指定フォルダへ日毎のログを書き込みます
        Using w As New StreamWriter(Path.Combine(dir, DateString.Replace("-", "") & ".txt"), True, System.Text.Encoding.Default)
            ' Append mode already opens at the end, so this seek only restates that position.
            w.BaseStream.Seek(0, SeekOrigin.End)
            w.WriteLine(msg)
            w.Flush()
            w.Close()
        End Using
    End Sub
End Class

Imports System.IO
Imports System.Text

Public Class FileOperation
    ''' <summary>
    ''' 根据索引文件检查运行文件
    ''' </summary>
    ''' <param name="IndexFilePath">索引文件地址</param>
    ''' <param name="DownloadFilePath">缺失项输出地址</param>
    ''' <param name="NetPath">网络地址参数</param>
    ''' <param name="AppPath">目录地址参数</param>
    ''' <returns>True则表示所有文件存在，False则表示有缺失</returns>
    Public Shared Function RuntimeFileCheck(ByVal IndexFilePath As String, ByVal DownloadFilePath As String, ByVal NetPath As String, ByVal AppPath As String) As Boolean
        ' The previous missing-file list is deleted before anything else, even when the index is
        ' absent, so no stale list survives a later call.
        If File.Exists(DownloadFilePath) Then File.Delete(DownloadFilePath)
        If File.Exists(IndexFilePath) Then
            Dim IndexReader As New StreamReader(IndexFilePath, System.Text.Encoding.Default)
            Dim FileStr As String = IndexReader.ReadToEnd
            IndexReader.Close()
            FileStr = Replace(FileStr, "$NETPATH", NetPath)
            FileStr = Replace(FileStr, "$APPPATH", AppPath)
            ' Placeholders are substituted before splitting, so the path values reach both the
            ' existence check and the written list. Lines break only at CRLF.
            Dim Lines() As String = Split(FileStr, vbCrLf)
            Dim FileMissing As Boolean = False
            Dim sBuilder As New StringBuilder
            For i As Integer = 0 To Lines.Length - 1
                ' Lines that are empty once spaces are removed, or that contain /// anywhere, are
                ' skipped.
                If Len(Replace(Lines(i), " ", "")) > 0 And InStr(Lines(i), "///") = 0 Then
                    Dim FileInfo() As String = Split(Lines(i), "----")
                    ' Field 2 is joined to field 0 with no separator, e.g. "a.dll----x----C:\App\"
                    ' checks C:\App\a.dll, so field 2 needs its trailing backslash; a line with
                    ' fewer than three ---- fields throws.
                    If Not File.Exists(FileInfo(2) + FileInfo(0)) Then
                        FileMissing = True
                        sBuilder.AppendLine(Lines(i))
                    End If
                End If
            Next
            If FileMissing Then
                ' The list file is overwritten, and it holds each missing line as substituted, one
                ' per line.
                Dim Writer As New StreamWriter(DownloadFilePath, False, System.Text.Encoding.Default)
                Writer.Write(sBuilder.ToString)
                Writer.Close()
                Return False
            Else
                Return True
            End If
        Else
            Throw New Exception("MangoCommonRuntime.FileOperation.RuntimeFileCheck：指定的索引文件不存在.")
        End If
    End Function
End Class

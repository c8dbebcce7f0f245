' Runs the built App.dll as its users do, with stubs/ on PATH, on input files written here in a
' folder whose name holds a space, so each run also checks that such a path reaches awk whole.
' An input of Nothing names a file that is not written.
Public Class Script2exeTests
    Private Const Notice As String = "mawk.exe {1.3.3 Adaptation for MBCS"

    ''' <summary>
    ''' Returns stdout, stderr and the exit code as text, in that order; callers index the result as
    ''' 0, 1 and 2.
    ''' </summary>
    Private Shared Function Run(ParamArray inputs() As String) As String()
        Dim dir As String = Directory.CreateTempSubdirectory("script2exe in").FullName
        Dim root As String = AppContext.BaseDirectory
        ' Walks up from the build output folder until a parent holds stubs/, so the tests find it
        ' however deep the output lies.
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            ' BaseDirectory ends in a separator, and GetDirectoryName would hand back the same
            ' folder without the trim.
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Dim info As New ProcessStartInfo("dotnet")
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "App.dll"))
        For i As Integer = 0 To inputs.Length - 1
            Dim name As String = Path.Combine(dir, "in" & i & ".htm")
            ' The file name is still passed when its input is Nothing, so the app is asked to read
            ' a file that does not exist.
            If inputs(i) IsNot Nothing Then File.WriteAllText(name, inputs(i))
            info.ArgumentList.Add(name)
        Next
        ' Puts stubs/ ahead of the inherited PATH, joined with the Unix separator, so its programs
        ' are found before any installed ones.
        info.Environment("PATH") = Path.Combine(root, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH")
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        ' Decodes stdout as UTF-8 so the full-width text compares equal to the literals below.
        info.StandardOutputEncoding = Text.Encoding.UTF8
        Using proc As Process = Process.Start(info)
            ' Reads stderr in the background while stdout is drained, so neither pipe can fill and
            ' stall the child before it exits.
            Dim stderr As Task(Of String) = proc.StandardError.ReadToEndAsync()
            Dim stdout As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return {stdout, stderr.Result, CStr(proc.ExitCode)}
        End Using
    End Function

    Private Shared Function Lines(text As String) As String()
        ' Drops every trailing newline before splitting, so "a" & vbLf & "b" & vbLf gives {"a",
        ' "b"} with no empty last element.
        Return text.TrimEnd(vbLf).Split(vbLf)
    End Function

    <Fact>
    Public Sub TwoFilesGetNotesNumberedAcrossBoth()
        ' ChrW(&HFF10 + n) is the full-width digit n, so the nine lines carry headings 0001 to
        ' 0009 in full-width form.
        Dim first As String = String.Join(vbLf, Enumerable.Range(1, 9).Select(Function(n) "<p>【０００" & ChrW(&HFF10 + n) & "】</p>"))
        Dim result() As String = Run(first & vbLf, "<p>【発明の名称】ろ過装置</p>" & vbLf)
        Dim out() As String = Lines(result(0))
        ' Nine lines from the first file plus one from the second.
        Assert.Equal(10, out.Length)
        Assert.Contains("【手続補正９】", out(8))
        ' The second file's note is numbered 10, so the counter carries on across files instead of
        ' restarting.
        Assert.Equal("<p><div class=""left""><br>【手続補正１０】<br>　　【補正対象書類名】　明細書<br>　　【補正対象項目名】　発明の名称<br>　　【補正方法】　変更<br>　　【補正の内容】<br></div>【発明の名称】ろ過装置</p>", out(9))
        Assert.Contains(Notice, result(1))
    End Sub

    <Fact>
    Public Sub TitleLinePassesThroughUntouched()
        Dim title As String = "<title>【発明の名称】【請求項１】</title>"
        ' Compares the whole stdout, trailing newline included.
        Assert.Equal(title & vbLf, Run(title & vbLf)(0))
    End Sub

    <Fact>
    Public Sub ClaimsSectionGetsOneFullTextNoteAndLaterClaimsStayUntagged()
        Dim out() As String = Lines(Run("<p>【特許請求の範囲】</p>" & vbLf & "<p>【請求項１】</p>" & vbLf)(0))
        Assert.Equal({
            "<p><div class=""left""><br>【手続補正１】<br>　　【補正対象書類名】　特許請求の範囲<br>　　【補正対象項目名】　全文<br>　　【補正方法】　変更<br>　　【補正の内容】<br></div>【特許請求の範囲】</p>",
            "<p>【請求項１】</p>"}, out)
    End Sub

    <Fact>
    Public Sub ClaimHeadingsAsChangeDeletionAndAddition()
        ' The last line uses an ASCII digit and is expected to pass through without a note.
        Dim out() As String = Lines(Run("<p>【請求項１】</p>" & vbLf & "<p>削除【請求項２】</p>" & vbLf &
                                        "<p>追加する【請求項３】本文</p>" & vbLf & "<p>【請求項1】</p>" & vbLf)(0))
        Assert.Equal({
            "<p><div class=""left""><br>【手続補正１】<br>　　【補正対象書類名】　特許請求の範囲<br>　　【補正対象項目名】　請求項１<br>　　【補正方法】　変更<br>　　【補正の内容】<br></div>【請求項１】</p>",
            "<p><div class=""left""><br>【手続補正２】<br>　　【補正対象書類名】　特許請求の範囲<br>　　【補正対象項目名】　請求項２<br>　　【補正方法】　削除</div></p>",
            "<p><div class=""left""><br>【手続補正３】<br>　　【補正対象書類名】　特許請求の範囲<br>　　【補正対象項目名】　請求項３<br>　　【補正方法】　追加<br>　　【補正の内容】<br></div>【請求項３】本文</p>",
            "<p>【請求項1】</p>"}, out)
    End Sub

    <Fact>
    Public Sub ParagraphAndFigureHeadingsAsChangeDeletionAndAdditionWithTheirDocument()
        Dim out() As String = Lines(Run("<p>【図１】</p>" & vbLf & "<p>削除【０００１】</p>" & vbLf & "<p>追加【０００２】本文</p>" & vbLf &
                                        "<p>【発明の名称】装置</p>" & vbLf & "<p>【配列表】</p>" & vbLf)(0))
        Assert.Equal({
            "<p><div class=""left""><br>【手続補正１】<br>　　【補正対象書類名】　図面<br>　　【補正対象項目名】　図１<br>　　【補正方法】　変更<br>　　【補正の内容】<br></div>【図１】</p>",
            "<p><div class=""left""><br>【手続補正２】<br>　　【補正対象書類名】　明細書<br>　　【補正対象項目名】　０００１<br>　　【補正方法】　削除</div></p>",
            "<p><div class=""left""><br>【手続補正３】<br>　　【補正対象書類名】　明細書<br>　　【補正対象項目名】　０００２<br>　　【補正方法】　追加<br>　　【補正の内容】<br></div>【０００２】本文</p>"}, out.Take(3))
        Assert.Contains("【補正対象書類名】　明細書<br>　　【補正対象項目名】　発明の名称<br>", out(3))
        Assert.Contains("【補正対象書類名】　明細書<br>　　【補正対象項目名】　配列表<br>", out(4))
    End Sub

    <Fact>
    Public Sub NoFileNameLeavesStdoutEmptyAndStillWritesTheNotice()
        ' Runs with no arguments at all.
        Dim result() As String = Run()
        Assert.Equal("", result(0))
        Assert.Contains(Notice, result(1))
    End Sub

    <Fact>
    Public Sub MissingInputFileEndsWithAwksErrorAndExitCode()
        ' The first file is written but in1.htm is not.
        Dim result() As String = Run("<p>本文</p>" & vbLf, Nothing)
        ' Output from the first file still appears before the failure.
        Assert.Equal("<p>本文</p>" & vbLf, result(0))
        Assert.Contains("in1.htm", result(1))
        Assert.NotEqual("0", result(2))
    End Sub
End Class

Imports System.IO
Imports Xunit

''' <summary>
''' One start of the program as stubs/start.sh starts it, on a drives folder of its own, with its real
''' dialogs answered through xdotool.
''' </summary>
Public Class Run
    Public ReadOnly Drives As String = Path.Combine(Path.GetTempPath(), "drives-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly User As String = Path.Combine(Drives, "C", "Users", Environment.UserName)
    Public ReadOnly Deletions As String = Path.Combine(User, "Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
    Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    ''' <summary>The folder of App.exe, where the shredding tool is to start.</summary>
    Public ReadOnly AppFolder As String = Path.Combine(Root, "src", "bin", "Debug", "net48")

    ''' <summary>
    ''' Writes a file under the drives folder ("C/docs/a.txt") and gives its path there.
    ''' </summary>
    Public Function MakeFile(ByVal name As String, ByVal content As String) As String
        Dim full As String = Path.Combine(Drives, name)
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllText(full, content)
        Return full
    End Function

    ''' <summary>
    ''' Starts the program on a Windows item path and, for each pair of a dialog title and a key, waits
    ''' for that dialog and presses the key. Gives what the program and the tools it started printed.
    ''' </summary>
    Public Function Send(ByVal item As String, ParamArray answers() As String) As String
        Dim start As New ProcessStartInfo(Path.Combine(Root, "stubs/start.sh"), """" & item & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("WIN_DRIVES") = Drives
        Using app As Process = Process.Start(start)
            Dim output = app.StandardOutput.ReadToEndAsync()
            Try
                For i As Integer = 0 To answers.Length - 1 Step 2
                    Answer(answers(i), answers(i + 1))
                Next
                Assert.True(app.WaitForExit(60000), "the program did not end")
            Finally
                If Not app.HasExited Then app.Kill()
            End Try
            Return output.Result
        End Using
    End Function

    Private Shared Sub Answer(ByVal title As String, ByVal key As String)
        Dim find As String = "search --sync --onlyvisible --name ""^" & title.Replace("?", "\?") & "$"""
        Dim window As String = Xdotool(find).Split(ControlChars.Lf)(0)
        Assert.True(window <> "", "no dialog " & title)
        Xdotool("windowfocus --sync " & window & " key " & key)
        ' The next dialog may have the same title: wait until this one is gone.
        For wait As Integer = 1 To 100
            If Not Xdotool(find.Replace("--sync ", "")).Contains(window) Then Exit Sub
            Threading.Thread.Sleep(100)
        Next
    End Sub

    Private Shared Function Xdotool(ByVal arguments As String) As String
        Dim start As New ProcessStartInfo("timeout", "30 xdotool " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using tool As Process = Process.Start(start)
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output.Trim()
        End Using
    End Function
End Class

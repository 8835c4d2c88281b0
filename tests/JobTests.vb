Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Each job of the program end to end, through its real dialogs. All in one class, so that no two runs
''' of App.exe overlap (the program ends when it sees another instance).
''' </summary>
Public Class JobTests
    Const Yes As String = "Return"
    Const No As String = "n"

    Declare Function getxattr Lib "libc" (ByVal path As String, ByVal name As String, ByVal value As Byte(), ByVal size As IntPtr) As IntPtr

    <Fact>
    Public Sub EachFileOnCGoesIntoItsOwnNumberedFolder()
        Dim run As New Run()
        Dim first As String = run.MakeFile("C/docs/a.txt", "first")
        Dim second As String = run.MakeFile("C/docs/b.txt", "second")
        run.Send("C:\docs\a.txt", "App", Yes, "Shred Now ?", No)
        run.Send("C:\docs\b.txt", "App", Yes, "Shred Now ?", No)
        Assert.Equal("first", File.ReadAllText(Path.Combine(run.Deletions, "1", "a.txt")))
        Assert.Equal("second", File.ReadAllText(Path.Combine(run.Deletions, "2", "b.txt")))
        Assert.False(File.Exists(first) Or File.Exists(second))
    End Sub

    <Fact>
    Public Sub AFolderOnCIsMovedWhole()
        Dim run As New Run()
        run.MakeFile("C/docs/old/a.txt", "a")
        run.MakeFile("C/docs/old/inner/b.txt", "b")
        run.Send("C:\docs\old", "App", Yes, "Shred Now ?", No)
        Assert.Equal("a", File.ReadAllText(Path.Combine(run.Deletions, "1", "old", "a.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(run.Deletions, "1", "old", "inner", "b.txt")))
        Assert.False(Directory.Exists(Path.Combine(run.Drives, "C", "docs", "old")))
    End Sub

    <Fact>
    Public Sub AnItemOnAnotherDriveIsCopiedToCAndMovedIntoThatDrivesFolder()
        Dim run As New Run()
        Dim original As String = run.MakeFile("D/work/c.txt", "on D")
        run.Send("D:\work\c.txt", "App", Yes, "Shred Now ?", No)
        Assert.Equal("on D", File.ReadAllText(Path.Combine(run.Deletions, "1", "c.txt")))
        Assert.Equal("on D", File.ReadAllText(Path.Combine(run.Drives, "D", "Secure Deletions", "1", "c.txt")))
        Assert.False(File.Exists(original))
    End Sub

    <Fact>
    Public Sub NoAtTheConfirmMovesNothing()
        Dim run As New Run()
        Dim item As String = run.MakeFile("C/docs/a.txt", "kept")
        run.Send("C:\docs\a.txt", "App", No)
        Assert.True(File.Exists(item))
        Assert.Empty(Directory.GetFileSystemEntries(run.User))
    End Sub

    <Fact>
    Public Sub AnItemThatDoesNotExistIsReportedAndNothingMoves()
        Dim run As New Run()
        ' The confirm, then the report that the item can not be located.
        run.Send("C:\docs\missing.txt", "App", Yes, "App", Yes)
        Assert.Empty(Directory.GetFileSystemEntries(run.User))
    End Sub

    <Fact>
    Public Sub TheStartMenuFolderStartsTheShreddingToolAndMovesNothing()
        Dim run As New Run()
        Dim startMenu As String = Path.Combine(run.User, "AppData", "Roaming", "Microsoft", "Windows", "Start Menu")
        Directory.CreateDirectory(startMenu)
        Dim output As String = run.Send("C:\Users\" & Environment.UserName & "\AppData\Roaming\Microsoft\Windows\Start Menu")
        Assert.Contains("Secure Delete stand-in started in " & run.AppFolder & ":", output)
        Assert.True(Directory.Exists(startMenu))
        Assert.Equal(New String() {Path.Combine(run.User, "AppData")}, Directory.GetFileSystemEntries(run.User))
    End Sub

    <Fact>
    Public Sub YesAtTheReportStartsTheShreddingToolThenEverythingIsEncrypted()
        Dim run As New Run()
        run.MakeFile("C/docs/old/a.txt", "a")
        Dim output As String = run.Send("C:\docs\old", "App", Yes, "Shred Now ?", Yes)
        Assert.Contains("Secure Delete stand-in started in " & run.AppFolder & ":", output)
        Dim entries As New List(Of String)(Directory.GetFileSystemEntries(run.Deletions, "*", SearchOption.AllDirectories))
        entries.Add(run.Deletions)
        Assert.Equal(4, entries.Count)
        For Each entry As String In entries
            Assert.True(getxattr(entry, "user.encrypted", Nothing, IntPtr.Zero).ToInt64() > 0, entry & " was not encrypted")
        Next
        Dim settings As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Garlarix\Secure Deletions\Settings")
        Assert.Null(settings.GetValue("receive"))
    End Sub

    <Fact>
    Public Sub APlainDeletionsFolderBesideTheSuffixedOneIsParkedInsideIt()
        Dim run As New Run()
        run.MakeFile("C/Users/" & Environment.UserName & "/Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}/1/x.txt", "earlier")
        run.MakeFile("C/Users/" & Environment.UserName & "/Secure Deletions/p.txt", "plain")
        run.MakeFile("C/docs/a.txt", "new")
        run.Send("C:\docs\a.txt", "App", Yes, "Shred Now ?", No)
        Assert.Equal("earlier", File.ReadAllText(Path.Combine(run.Deletions, "1", "x.txt")))
        Assert.Equal("plain", File.ReadAllText(Path.Combine(run.Deletions, "2", "Secure DeletionsA", "p.txt")))
        Assert.Equal("new", File.ReadAllText(Path.Combine(run.Deletions, "3", "a.txt")))
        Assert.False(Directory.Exists(Path.Combine(run.User, "Secure Deletions")))
    End Sub
End Class

' Moves one file or folder, passed to the constructor, into a numbered subfolder of a per-user
' "Secure Deletions" folder after the user agrees, then reports the folder's size and offers to
' launch Secure Delete.exe. MainForm_Load drives the work: it reconciles the plain folder name
' with its GUID-suffixed twin, picks the next free number, moves the item, and renames the folder
' back to the suffixed name. Items not on C: go through ExternalDeletions1, which copies them to
' C: and moves them into a matching folder on their own drive. Both paths retry with GoTo until
' the item is gone or a pass counter reaches 25. Once the item is gone, FoldersMoved sizes the
' folder with DirSize, prompts the user, and applies EncryptFileW through EncryptContents and
' EncryptPath.
Imports System.IO
Imports Microsoft.Win32
Imports System.Threading

Namespace Reception

    Public Class MainForm

        ''' <summary>
        ''' Only the path is kept, in fileOrfolder, which MainForm_Load reads when the form loads.
        ''' </summary>
        Public Sub New(ByVal isEncrypt As Boolean, ByVal file As String)
            InitializeComponent()
            fileOrfolder = file
            ' The title is the bare name plus an apostrophe, so "C:\Temp\report.txt" gives
            ' "report.txt'".
            Text = IO.Path.GetFileName(file) & "'"
        End Sub

        Const SW_SHOWNORMAL As Short = 1 '  Activates and displays a window.
        ''' <summary>
        ''' Number of the subfolder chosen under C:\Users\&lt;name&gt;\Secure Deletions in the
        ''' current pass of MainForm_Load; ExternalDeletions1 copies into the same number.
        ''' </summary>
        Dim DNTcount1 As Integer
        ''' <summary>
        ''' Pass counter for MainForm_Load's Retry loop. It starts at 0, is lifted to 1 and then
        ''' incremented, so the first pass sees 2 and the 24th pass sees 25, where the process gives
        ''' up.
        ''' </summary>
        Dim DNTcount As Integer
        ''' <summary>
        ''' Pass counter for ExternalDeletions1. Being a field, it keeps counting across every call
        ''' that MainForm_Load makes on its own retries, and is never reset.
        ''' </summary>
        Dim DNTcount2 As Integer
        Dim Delayed As Integer
        ''' <summary>
        ''' One FileSystemObject shared by every method for existence checks, moves, copies and
        ''' folder creation.
        ''' </summary>
        Private fso As New IWshRuntimeLibrary.FileSystemObject
        Dim fileOrfolder As String = ""
        ''' <summary>
        ''' Drive part of fileOrfolder, such as "D:" for "D:\Data\a.txt". MainForm_Load sets it
        ''' before calling ExternalDeletions1, which builds all its paths from it.
        ''' </summary>
        Dim theDrive As String
        Dim fldr
        Dim OneFile As String
        ''' <summary>
        ''' EncryptContents reassigns this in each recursive call. For Each evaluates its array
        ''' once, so an outer loop keeps walking its own list.
        ''' </summary>
        Dim TheFiles() As String
        Dim SubFolder As String
        ''' <summary>
        ''' Reassigned by each recursive EncryptContents call, like TheFiles, without disturbing a
        ''' loop already in progress.
        ''' </summary>
        Dim SubFolders() As String
        Dim strFolder As String

        ''' <summary>
        ''' Does all the work at load time. It ends the process through Application.Exit or End, so
        ''' the form is never used for input.
        ''' </summary>
        Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            Dim ans As DialogResult
            ' The comparison is an exact string match, so the path must be spelled the same, case
            ' included, with no trailing backslash, to take this branch.
            Dim myStartMenuFolder As String = "C:\Users\" & Environment.UserName & "\AppData\Roaming\Microsoft\Windows\Start Menu"
            If fileOrfolder = myStartMenuFolder Then
                Dim directoryName As String
                Dim fileName As String
                directoryName = Application.StartupPath
                fileName = directoryName & "\Secure Delete.exe"

                ' Launches the helper from the startup folder with no parameters and does not
                ' wait; this process then exits without moving anything.
                ShellExecute(0, "Open", fileName, Nothing, directoryName, SW_SHOWNORMAL)
                Application.Exit()
                Exit Sub
            End If

            ' The yes/no result is stored as a DialogResult; answering No ends the process
            ' immediately through End.
            ans = MsgBox("Do you want to send this item to your 'Secure Deletions' Folder?" & vbCrLf & " " & vbCrLf & fileOrfolder, vbYesNo Or vbQuestion)
            If ans = DialogResult.No Then
                End
            End If

            ' A path that is neither an existing file nor an existing folder stops here, before
            ' any folder is created or renamed.
            If fso.FileExists(fileOrfolder) = False And fso.FolderExists(fileOrfolder) = False Then
                MsgBox("The file system object can not be located.")
                Application.Exit()
                Exit Sub
            End If

            If fso.FileExists(fileOrfolder) Then
                ' Setting the attributes to normal clears read-only, hidden and system, so these
                ' flags cannot block the move below.
                SetAttr(fileOrfolder, vbNormal)
            End If

' Re-entered from the end of the Try body and from the Catch; every pass redoes the folder
' reconciliation from scratch.
Retry:
            Try
                ' Guarantees a floor of 1 before the increment, so DNTcount is at least 2 on every
                ' pass.
                If DNTcount <= 1 Then DNTcount = 1
                DNTcount = DNTcount + 1

                ' A leftover "A" folder from an earlier interrupted run is renamed to "B", freeing
                ' the "A" name for the step below.
                If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure DeletionsA") Then
                    Rename("C:\Users\" & Environment.UserName & "\Secure DeletionsA", "C:\Users\" & Environment.UserName & "\Secure DeletionsB")
                End If

                ' When both the plain and the suffixed folder exist, the plain one is moved aside
                ' as "A", the suffixed one takes the plain name, and "A" (and "B", if present) are
                ' filed into a new numbered subfolder, merging the two.
                If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions") And fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") Then
                    Rename("C:\Users\" & Environment.UserName & "\Secure Deletions", "C:\Users\" & Environment.UserName & "\Secure DeletionsA")
                    Rename("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}", "C:\Users\" & Environment.UserName & "\Secure Deletions")
                    Dim DNTrec As Integer = 1
                    Dim DNTrecLoop As Integer = 1
                    ' Finds the first free number. Each iteration steps past n if n exists, then
                    ' creates n if n is free. With 1 and 2 present: 1 exists, so n becomes 2; 2
                    ' exists, so no folder is made; the next iteration moves n to 3, which is free
                    ' and is created.
                    Do Until DNTrecLoop = 2
                        If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTrec) Then
                            DNTrec = DNTrec + 1
                        End If
                        If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTrec) = False Then
                            fso.CreateFolder("C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTrec)
                            DNTrecLoop = 2
                        End If
                    Loop
                    ' The trailing backslash tells MoveFolder to put "A" inside the numbered
                    ' folder under its own name, rather than rename it.
                    fso.MoveFolder("C:\Users\" & Environment.UserName & "\Secure DeletionsA", "C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTrec & "\")
                    If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure DeletionsB") Then
                        fso.MoveFolder("C:\Users\" & Environment.UserName & "\Secure DeletionsB", "C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTrec & "\")
                    End If

                    ' Polls every 100 ms and repeats the move for as long as "A" still exists. The
                    ' loop has no pass limit.
                    Do While fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure DeletionsA")
                        Thread.Sleep(100)
                        If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure DeletionsA") Then
                            fso.MoveFolder("C:\Users\" & Environment.UserName & "\Secure DeletionsA", "C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTrec & "\")
                        End If
                    Loop
                End If

                ' The condition reduces to "suffixed exists and plain does not". The folder is
                ' then renamed to the plain name so the steps below can use that path.
                If (fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions") = True Or fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = True) AndAlso (fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = True And fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions") = False) Then
                    Rename("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}", "C:\Users\" & Environment.UserName & "\Secure Deletions")
                End If

                ' With neither name present, a fresh plain folder is created, so a first run
                ' starts at subfolder 1.
                If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions") = False And fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = False Then
                    fso.CreateFolder("C:\Users\" & Environment.UserName & "\Secure Deletions")
                End If

                ' Same first-free-number search as above, but the result is kept in the field
                ' DNTcount1, because ExternalDeletions1 copies into that folder.
                DNTcount1 = 1
                Dim DNTrecLoop1 As Integer = 1
                Do Until DNTrecLoop1 = 2
                    If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTcount1) Then
                        DNTcount1 = DNTcount1 + 1
                    End If
                    If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTcount1) = False Then
                        fso.CreateFolder("C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTcount1)
                        DNTrecLoop1 = 2
                    End If
                Loop

                ' FileSystemObject.GetDriveName returns the drive prefix, such as "E:" for
                ' "E:\x\y.txt".
                theDrive = fso.GetDriveName(fileOrfolder)

                ' An item that is the suffixed folder at the root of its own drive ends the
                ' process here, before anything is moved.
                If fileOrfolder = theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}" Then
                    End
                    Application.Exit()
                    Exit Sub
                End If

                ' Items on C: are moved directly into the chosen numbered subfolder. The test is
                ' an exact match on "C:".
                If theDrive = "C:" Then
                    If fso.FileExists(fileOrfolder) Then
                        fso.MoveFile(fileOrfolder, "C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTcount1 & "\")
                    End If
                    If fso.FolderExists(fileOrfolder) Then
                        fso.MoveFolder(fileOrfolder, "C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTcount1 & "\")
                    End If
                End If

                ' Other drives are handed to ExternalDeletions1, which uses theDrive and DNTcount1
                ' as set above.
                If theDrive <> "C:" Then
                    ExternalDeletions1()
                End If

                ' After the move, the plain name is switched back to the suffixed name, but only
                ' when no suffixed folder already exists.
                If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions") = True And fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = False Then
                    Rename("C:\Users\" & Environment.UserName & "\Secure Deletions", "C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                End If

                ' If the item still exists, the move failed this pass. The loop retries, and on
                ' the pass where DNTcount is 25 it restores the suffixed name and ends.
                If fso.FileExists(fileOrfolder) Then
                    If DNTcount = 25 Then
                        If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions") And fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = False Then
                            Rename("C:\Users\" & Environment.UserName & "\Secure Deletions", "C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                        End If
                        End
                    End If
                    GoTo Retry
                ElseIf fso.FolderExists(fileOrfolder) Then
                    If DNTcount = 25 Then
                        If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions") And fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = False Then
                            Rename("C:\Users\" & Environment.UserName & "\Secure Deletions", "C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                        End If
                        End
                    End If
                    GoTo Retry
                Else
                    ' Reached only when the item no longer exists as a file or as a folder.
                    FoldersMoved()
                    Application.Exit()
                End If
            Catch ex As Exception
                ' Any exception in the pass also retries. DNTcount was already raised at the top
                ' of the Try, so exceptions still count toward the 25-pass limit.
                If DNTcount < 25 Then
                    GoTo Retry
                ElseIf DNTcount = 25 Then
                    If fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions") And fso.FolderExists("C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = False Then
                        Rename("C:\Users\" & Environment.UserName & "\Secure Deletions", "C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                    End If
                    End
                End If
            End Try
            End
        End Sub

        ''' <summary>
        ''' Runs after a successful move: sizes the suffixed folder, offers to shred it, encrypts
        ''' its contents, and clears the registry value.
        ''' </summary>
        Private Sub FoldersMoved()
            ' GetProcessesByName includes this process, so UBound above 0 means at least two
            ' instances are running; for example, two instances give UBound 1. This instance then
            ' ends without prompting or encrypting.
            If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
                End
            End If
            Thread.Sleep(100)
            Dim SecureDeletions1 As String
            Try
                'Get the size of the directory
                SecureDeletions1 = "C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}"
                Dim sizeInBytes As Long
                Dim sizeInKB As String
                ' IncludeSubFolders True makes DirSize recurse, so the numbered subfolders and
                ' everything inside them are counted.
                sizeInBytes = Me.DirSize(SecureDeletions1, True)
                ' Integer division is used throughout. For example, 5,000,000 bytes gives 4882 KB
                ' and 4 MB. sizeInKB is a String, so the comparisons below convert it back to a
                ' number.
                sizeInKB = sizeInBytes \ 1024
                Dim sizeInMB As Integer = sizeInBytes \ 1048576
                ' Exactly one of the three prompts is shown: under 1 KB, 1 KB up to under 1 MB, or
                ' 1 MB and above. For example, 600,000 bytes gives 585 KB and 0 MB, which selects
                ' the middle prompt.
                If sizeInKB < 1 Then
                    Dim rtnvalue As DialogResult = MessageBox.Show("Item(s) have been moved to the Secure Deletions folder." & vbCrLf & " " & vbCrLf & "(If the move was not successful the item(s) were most likely open or in use.)" & vbCrLf & " " & vbCrLf & "The Secure Deletions Folder size is now less than a kilobyte." & vbCrLf & " " & vbCrLf & "Do you want to shred the Secure Deletions folder at this time?", "Shred Now ?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If rtnvalue = DialogResult.Yes Then
                        Dim directoryName As String
                        Dim fileName As String
                        directoryName = Application.StartupPath
                        fileName = directoryName & "\Secure Delete.exe"
                        ' Answering Yes only starts Secure Delete.exe and does not wait for it, so
                        ' the encryption below runs in either case.
                        ShellExecute(0, "Open", fileName, Nothing, directoryName, SW_SHOWNORMAL)
                    End If
                End If
                If sizeInMB < 1 And sizeInKB >= 1 Then
                    Dim rtnvalue As DialogResult = MessageBox.Show("Item(s) have been moved to the Secure Deletions folder." & vbCrLf & " " & vbCrLf & "(If the move was not successful the item(s) were most likely open or in use.)" & vbCrLf & " " & vbCrLf & "The Secure Deletions Folder size is now... " & sizeInKB & " KB" & vbCrLf & " " & vbCrLf & "Do you want to shred the Secure Deletions folder at this time?", "Shred Now ?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If rtnvalue = DialogResult.Yes Then
                        Dim directoryName As String
                        Dim fileName As String
                        directoryName = Application.StartupPath
                        fileName = directoryName & "\Secure Delete.exe"
                        ShellExecute(0, "Open", fileName, Nothing, directoryName, SW_SHOWNORMAL)
                    End If
                End If
                If sizeInMB >= 1 Then
                    Dim rtnvalue As DialogResult = MessageBox.Show("Item(s) moved to the Secure Deletions folder." & vbCrLf & "  " & vbCrLf & "(If the move was not successful the item(s) were most likely open or in use.)" & vbCrLf & " " & vbCrLf & "The Secure Deletions Folder size is now... " & sizeInMB & " MB" & vbCrLf & " " & vbCrLf & "Do you want to shred the Secure Deletions folder at this time?", "Shred Now ?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If rtnvalue = DialogResult.Yes Then
                        Dim directoryName As String
                        Dim fileName As String
                        directoryName = Application.StartupPath
                        fileName = directoryName & "\Secure Delete.exe"
                        ShellExecute(0, "Open", fileName, Nothing, directoryName, SW_SHOWNORMAL)
                    End If
                End If

                ' EncryptFileW is applied to every file and subfolder first, and to the root
                ' folder last.
                strFolder = "C:\Users\" & Environment.UserName & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}"
                EncryptContents(strFolder)
                Thread.Sleep(10)
                EncryptPath(strFolder)
                ' The key is opened writable so that the value can be deleted. Any exception in
                ' this Try, from sizing, encryption or the registry, is swallowed, and the process
                ' still exits.
                Dim myReg As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Garlarix\Secure Deletions\Settings", True)
                ' The value is removed only when it reads as something. DeleteValue with False
                ' raises no error if the value is missing.
                If Not myReg.GetValue("receive") = Nothing Then
                    myReg.DeleteValue("receive", False)
                End If
            Catch ex As Exception
            End Try
            Application.Exit()
        End Sub

        ''' <summary>
        ''' Sums file lengths in bytes, recursing into subfolders when asked. For example, files of
        ''' 100 and 200 bytes plus a subfolder holding 50 bytes give 350.
        ''' </summary>
        Public Function DirSize(ByVal DirPath As String, _
             ByVal IncludeSubFolders As Boolean) As Long
            Dim ReturnVal As Long
            Dim objDir As New System.IO.DirectoryInfo(DirPath)
            Try
                ' An exception such as access denied stops counting at this level only. The sum
                ' gathered so far is returned, and parent levels keep counting.
                For Each objFile As System.IO.FileInfo In objDir.GetFiles
                    ReturnVal += objFile.Length
                Next
                If IncludeSubFolders = True Then
                    For Each objSubDir As System.IO.DirectoryInfo _
                        In objDir.GetDirectories
                        ReturnVal += DirSize(objSubDir.FullName, IncludeSubFolders)
                    Next
                End If
            Catch ex As Exception

            End Try
            Return ReturnVal
        End Function

        ''' <summary>
        ''' Handles items on drives other than C:. It copies the item to
        ''' C:\Users\&lt;name&gt;\Secure Deletions\&lt;DNTcount1&gt;, reconciles a "Secure
        ''' Deletions" folder at the root of theDrive the same way MainForm_Load does, and moves the
        ''' item into a new numbered subfolder there. It retries by GoTo until DNTcount2 reaches 25,
        ''' then ends the process.
        ''' </summary>
        Private Sub ExternalDeletions1()
RetryAgain1:
            Try
                If DNTcount2 <= 1 Then DNTcount2 = 1
                DNTcount2 = DNTcount2 + 1

                ' MainForm_Load calls this only for non-C: drives. The guard jumps to the end of
                ' the Try so that nothing is copied or moved for C:.
                If theDrive = "C:" Then
                    GoTo JumpDown1
                End If

                If fso.FileExists(fileOrfolder) Then
                    ' Overwrite is True because every retry pass copies again into the same
                    ' DNTcount1 folder, which stays fixed during this call.
                    fso.CopyFile(fileOrfolder, "C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTcount1 & "\", True)
                End If
                If fso.FolderExists(fileOrfolder) Then
                    fso.CopyFolder(fileOrfolder, "C:\Users\" & Environment.UserName & "\Secure Deletions\" & DNTcount1 & "\", True)
                End If

                ' From here on, the same A/B merge and renaming steps as in MainForm_Load run at
                ' the drive root, for example on "D:\Secure Deletions".
                If fso.FolderExists(theDrive & "\Secure DeletionsA") Then
                    Rename(theDrive & "\Secure DeletionsA", theDrive & "\Secure DeletionsB")
                End If

                If fso.FolderExists(theDrive & "\Secure Deletions") And fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") Then
                    Rename(theDrive & "\Secure Deletions", theDrive & "\Secure DeletionsA")
                    Rename(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}", theDrive & "\Secure Deletions")
                    Dim DNTrec As Integer = 1
                    Dim DNTrecLoop As Integer = 1
                    Do Until DNTrecLoop = 2
                        If fso.FolderExists(theDrive & "\Secure Deletions\" & DNTrec) Then
                            DNTrec = DNTrec + 1
                        End If
                        If fso.FolderExists(theDrive & "\Secure Deletions\" & DNTrec) = False Then
                            fso.CreateFolder(theDrive & "\Secure Deletions\" & DNTrec)
                            DNTrecLoop = 2
                        End If
                    Loop
                    fso.MoveFolder(theDrive & "\Secure DeletionsA", theDrive & "\Secure Deletions\" & DNTrec & "\")
                    If fso.FolderExists(theDrive & "\Secure DeletionsB") Then
                        fso.MoveFolder(theDrive & "\Secure DeletionsB", theDrive & "\Secure Deletions\" & DNTrec & "\")
                    End If

                    Do While fso.FolderExists(theDrive & "\Secure DeletionsA")
                        Thread.Sleep(100)
                        If fso.FolderExists(theDrive & "\Secure DeletionsA") Then
                            fso.MoveFolder(theDrive & "\Secure DeletionsA", theDrive & "\Secure Deletions\" & DNTrec & "\")
                        End If
                    Loop
                End If

                If (fso.FolderExists(theDrive & "\Secure Deletions") = True Or fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = True) AndAlso (fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = True And fso.FolderExists(theDrive & "\Secure Deletions") = False) Then
                    Rename(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}", theDrive & "\Secure Deletions")
                End If

                If fso.FolderExists(theDrive & "\Secure Deletions") = False And fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = False Then
                    fso.CreateFolder(theDrive & "\Secure Deletions")
                    Thread.Sleep(10)
                End If

                ' Kept local, so every retry pass picks, and creates, a new numbered folder on the
                ' item's drive.
                Dim DNTrecTwo As Integer = 1
                Dim DNTrecTwoLoop As Integer = 1
                Do Until DNTrecTwoLoop = 2
                    If fso.FolderExists(theDrive & "\Secure Deletions\" & DNTrecTwo) Then
                        DNTrecTwo = DNTrecTwo + 1
                    End If
                    If fso.FolderExists(theDrive & "\Secure Deletions\" & DNTrecTwo) = False Then
                        fso.CreateFolder(theDrive & "\Secure Deletions\" & DNTrecTwo)
                        DNTrecTwoLoop = 2
                    End If
                Loop
                If fso.FileExists(fileOrfolder) Then
                    ' The item leaves its drive for that drive's own folder. The copy made earlier
                    ' on C: stays in place.
                    fso.MoveFile(fileOrfolder, theDrive & "\Secure Deletions\" & DNTrecTwo & "\")
                End If
                If fso.FolderExists(fileOrfolder) Then
                    fso.MoveFolder(fileOrfolder, theDrive & "\Secure Deletions\" & DNTrecTwo & "\")
                End If

                ' An item still present means the move failed. The method retries while DNTcount2
                ' is below 25, and otherwise restores the suffixed name and ends.
                If fso.FileExists(fileOrfolder) Then

                    If DNTcount2 < 25 Then
                        GoTo RetryAgain1
                    ElseIf DNTcount2 = 25 Then
                        If fso.FolderExists(theDrive & "\Secure Deletions") And fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = False Then
                            Rename(theDrive & "\Secure Deletions", theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                        End If
                        If fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") Then
                            ' GetFolder returns a late-bound Folder object held in fldr, whose
                            ' Attributes property is then assigned directly.
                            fldr = fso.GetFolder(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                            fldr.Attributes = &HFFFFFFFF
                        End If
                        End
                    End If
                Else
                    If fso.FolderExists(fileOrfolder) Then
                        If DNTcount2 < 25 Then
                            GoTo RetryAgain1
                        ElseIf DNTcount2 = 25 Then
                            If fso.FolderExists(theDrive & "\Secure Deletions") And fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = False Then
                                Rename(theDrive & "\Secure Deletions", theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                            End If
                            If fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") Then
                                fldr = fso.GetFolder(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                                fldr.Attributes = &HFFFFFFFF
                            End If
                            End
                        End If
                    End If
                End If
' Reached by the C: guard and by any pass on which the item was moved and no longer exists; the
' method then returns to MainForm_Load.
JumpDown1:
            Catch ex As Exception
                ' Exceptions follow the same 25-pass rule as a failed move, using the same
                ' DNTcount2 that the Try body has already incremented.
                If DNTcount2 < 25 Then
                    GoTo RetryAgain1
                ElseIf DNTcount2 = 25 Then
                    If fso.FolderExists(theDrive & "\Secure Deletions") And fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") = False Then
                        Rename(theDrive & "\Secure Deletions", theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                    End If
                    If fso.FolderExists(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}") Then
                        fldr = fso.GetFolder(theDrive & "\Secure Deletions.{645FF040-5081-101B-9F08-00AA002F954E}")
                        fldr.Attributes = &HFFFFFFFF
                    End If
                    End
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Walks the tree depth first: files at this level, then each subfolder itself followed by
        ''' its contents. For a root holding a.txt and sub\b.txt the order is a.txt, sub, sub\b.txt;
        ''' the caller encrypts the root last.
        ''' </summary>
        Private Sub EncryptContents(ByVal strFolder As String)
            ' Directory.GetFiles throws if the folder is missing, and FoldersMoved's empty Catch
            ' absorbs that.
            TheFiles = Directory.GetFiles(strFolder)
            Thread.Sleep(10)
            For Each OneFile In TheFiles
                EncryptPath(OneFile)
                Thread.Sleep(10)
            Next
            Thread.Sleep(10)
            SubFolders = Directory.GetDirectories(strFolder)
            Thread.Sleep(10)
            For Each SubFolder In SubFolders
                EncryptPath(SubFolder)
                EncryptContents(SubFolder)
            Next
        End Sub

        ''' <summary>
        ''' Declare Unicode with the "W" alias passes the String as UTF-16 text to EncryptFileW, so
        ''' names outside the ANSI code page are kept.
        ''' </summary>
        Private Declare Unicode Function EncryptFile Lib "ADVAPI32" Alias "EncryptFileW" _
           (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpFileName As String) As Boolean

        ''' <summary>
        ''' With no Unicode or Auto keyword, the strings are marshalled as ANSI, which matches the
        ''' ShellExecuteA alias. Passing Nothing for lpParameters sends a null pointer.
        ''' </summary>
        Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" _
           (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

        ''' <summary>
        ''' This returns the Boolean result of EncryptFileW for the given path.
        ''' </summary>
        Public Function EncryptPath(ByVal strFileName As String) As Boolean
            ' EncryptFileW works on both files and folders; called on a folder, it marks the
            ' folder so that new files created inside are encrypted.
            EncryptPath = EncryptFile(strFileName)
        End Function
    End Class
End Namespace

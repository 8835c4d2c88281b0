Namespace Reception
Module Startup
    Declare Ansi Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (ByVal lpszShortPath As String, ByVal lpszLongPath As String, ByVal cchBuffer As Integer) As Integer

    <STAThread()>
    Sub Main(ByVal args() As String)
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Garlarix\Secure Deletions\Settings", True)
        If key Is Nothing Then
            key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Garlarix\Secure Deletions\Settings")
        End If
        ' Keeps any existing value and sets the default only when it is absent.
        If key.GetValue("receive") = Nothing Then
            key.SetValue("receive", "1")

        End If
        key.Close()


        Application.EnableVisualStyles()
        Application.DoEvents()
        ' Needs a path argument; args(0) throws when none is given.
        Dim form As New MainForm(True, GetLongFileName(args(0)))
        Application.Run(form)
    End Sub

    Function GetLongFileName(ByVal sShortFileName As String) As String
        Dim lLen As Integer
        Dim lPathLength As Integer
        Dim sLongFileName As String
        sLongFileName = Space(255)
        lLen = Len(sLongFileName)
        ' Returns the copied length, or 0 on failure; Left then strips the space padding, giving
        ' an empty string for an unresolvable path. A buffer that is too small gives the size
        ' needed instead, and the call is made again with a buffer of that size.
        lPathLength = GetLongPathName(sShortFileName, sLongFileName, lLen)
        If lPathLength > lLen Then
            sLongFileName = Space(lPathLength)
            lPathLength = GetLongPathName(sShortFileName, sLongFileName, lPathLength)
        End If
        Return Left(sLongFileName, lPathLength)
    End Function

End Module
End Namespace

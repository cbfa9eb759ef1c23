' The portable folders are laid out beside this assembly, where Main looks for them, with the
' stand-in client as App\Dropbox.exe. The tests share that folder, so they stay in one class and
' run one at a time. No test takes a path that shows a message box.
Public Class LauncherTests

    Private ReadOnly strBase As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly strData As String = Path.Combine(strBase, "Data")
    Private ReadOnly strDb As String = Path.Combine(strData, "AppData", "Roaming", "Dropbox", "dropbox.db")
    Private ReadOnly strSync As String = Path.Combine(strBase, "Dropbox")
    Private ReadOnly strBox As String = Path.GetFullPath(Path.Combine(strBase, "..", "Box"))
    Private ReadOnly strAbs As String = Path.GetFullPath(Path.Combine(strBase, "..", "Abs"))

    Public Sub New()
        For Each strDir As String In {strData, strSync, strBox, strAbs}
            If Directory.Exists(strDir) Then Directory.Delete(strDir, True)
        Next
        File.Delete(Path.Combine(strBase, "DropboxPortable.xml"))
        Environment.SetEnvironmentVariable("APPDATA", "C:\Users\me\AppData\Roaming")
        Environment.SetEnvironmentVariable("USERPROFILE", "C:\Users\me")
    End Sub

    <Fact>
    Public Sub ConfigFileChoosesTheSyncFolder()
        CreateDb(strDb)
        Directory.CreateDirectory(strBox)
        Directory.CreateDirectory(strAbs)
        Directory.CreateDirectory(strSync)
        Dim strToBox As String = "<config name=""DropboxPath"">..\Box</config>"
        Dim strToAbs As String = "<config name=""DropboxPath"">" & strAbs & "</config>"

        ' A relative path is resolved against the launcher folder, an absolute one replaces it.
        Assert.Equal(strBox, LaunchWith(strToBox))
        Assert.Equal(strAbs, LaunchWith(strToAbs))
        ' A repeated name takes the later text.
        Assert.Equal(strBox, LaunchWith(strToAbs & strToBox))
        ' Reading stops at a config element with no name, keeping what was read before it.
        Assert.Equal(strAbs, LaunchWith(strToAbs & "<config>x</config>" & strToBox))
        ' With no file, what an earlier file set is not used.
        Assert.Equal(strSync, LaunchWith(Nothing))
    End Sub

    <Fact>
    Public Sub NormalLaunchUpdatesTheSyncFolderAndStartsTheClient()
        CreateDb(strDb)
        Directory.CreateDirectory(strSync)

        Main()

        Assert.Equal(1, ClientsRunning(1))
        KillDropbox()
        Assert.Equal(strSync, ReadDbPath(strDb))

        ' Letters beyond ASCII are kept, as \u escapes.
        Directory.CreateDirectory(Path.Combine(strBox, "Café Ж"))
        Assert.Equal(Path.Combine(strBox, "Café Ж"), LaunchWith("<config name=""DropboxPath"">..\Box\Café Ж</config>"))
    End Sub

    <Fact>
    Public Sub FirstTimeSetupStartsTheClientInDataWritesThePathAndStopsIt()
        ' A normal launch first, for the paths that Main sets.
        CreateDb(strDb)
        Directory.CreateDirectory(strSync)
        Main()
        KillDropbox()
        Directory.Delete(strData, True)
        Dim strDocsKey As String = "HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Explorer\DocFolderPaths"
        Registry.SetValue(strDocsKey, Environment.UserName, "docs")

        BackupDocsKey()
        RunDropbox()
        Registry.SetValue(strDocsKey, Environment.UserName, "changed by the client")

        ' The stand-in creates its settings where APPDATA points.
        For intTry As Integer = 1 To 100
            If File.Exists(strDb) AndAlso New FileInfo(strDb).Length > 0 AndAlso Not File.Exists(strDb & "-journal") Then Exit For
            Thread.Sleep(100)
        Next
        KillDropbox()
        Assert.Equal(0, ClientsRunning(0))
        RestoreDocsKey()
        Assert.Equal("docs", Registry.GetValue(strDocsKey, Environment.UserName, Nothing))

        UpdateDbPath(strDb, strSync)
        Assert.Equal(strSync, ReadDbPath(strDb))

        ' Cancelling setup after the client was stopped deletes its settings.
        KillDropbox(strDb)
        Assert.False(File.Exists(strDb))
    End Sub

    <Fact>
    Public Sub OldSettingsFolderUnderDataIsMovedIntoPlace()
        Dim strOld As String = Path.Combine(strData, "Old", "Dropbox")
        Dim strTarget As String = Path.GetDirectoryName(strDb)
        CreateDb(Path.Combine(strOld, "dropbox.db"))
        File.WriteAllText(Path.Combine(strOld, "host.db"), "old")
        Directory.CreateDirectory(Path.Combine(strOld, "sub"))
        File.WriteAllText(Path.Combine(strOld, "sub", "x.txt"), "x")
        Directory.CreateDirectory(strTarget)
        File.WriteAllText(Path.Combine(strTarget, "host.db"), "kept")
        Directory.CreateDirectory(strSync)

        Main()

        Assert.Equal(1, ClientsRunning(1))
        KillDropbox()
        Assert.Equal("kept", File.ReadAllText(Path.Combine(strTarget, "host.db")))
        Assert.Equal("x", File.ReadAllText(Path.Combine(strTarget, "sub", "x.txt")))
        Assert.Equal(strSync, ReadDbPath(strDb))
    End Sub

    Private Function LaunchWith(strConfig As String) As String
        Dim strFile As String = Path.Combine(strBase, "DropboxPortable.xml")
        If strConfig Is Nothing Then
            File.Delete(strFile)
        Else
            File.WriteAllText(strFile, "<DropboxPortable>" & strConfig & "</DropboxPortable>")
        End If
        Main()
        KillDropbox()
        Return ReadDbPath(strDb)
    End Function

    ' A settings database as the client leaves it, with a dropbox_path row.
    Private Sub CreateDb(strFile As String)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        Using objSQLConn As New SQLiteConnection("Data Source=" & strFile & ";")
            objSQLConn.Open()
            Using objSQLCmd As SQLiteCommand = objSQLConn.CreateCommand
                objSQLCmd.CommandText = "CREATE TABLE config (key TEXT PRIMARY KEY, value TEXT);"
                objSQLCmd.ExecuteNonQuery()
                objSQLCmd.CommandText = "INSERT INTO config (key, value) VALUES (@key, @value);"
                objSQLCmd.Parameters.AddWithValue("@key", "dropbox_path")
                objSQLCmd.Parameters.AddWithValue("@value", "old")
                objSQLCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' The folder in the dropbox_path value, whose backslashes and letters beyond ASCII are written
    ' as \u escapes.
    Private Function ReadDbPath(strFile As String) As String
        Using objSQLConn As New SQLiteConnection("Data Source=" & strFile & ";")
            objSQLConn.Open()
            Using objSQLCmd As SQLiteCommand = objSQLConn.CreateCommand
                objSQLCmd.CommandText = "SELECT value FROM config WHERE key = @key;"
                objSQLCmd.Parameters.AddWithValue("@key", "dropbox_path")
                Dim strValue As String = Encoding.ASCII.GetString(Convert.FromBase64String(objSQLCmd.ExecuteScalar()))
                Assert.StartsWith("V", strValue)
                Assert.EndsWith(vbLf & "p1" & vbLf & ".", strValue)
                Dim strPath As String = strValue.Substring(1, strValue.Length - 6)
                Assert.DoesNotMatch("\\(?!u[0-9A-F]{4})", strPath)
                Return Path.GetFullPath(Regex.Unescape(strPath).Replace("\", Path.DirectorySeparatorChar))
            End Using
        End Using
    End Function

    ' Waits up to ten seconds for intCount stand-in clients from this folder to run, and returns
    ' how many run. Mono runs them, so they are found by their command line.
    Private Function ClientsRunning(intCount As Integer) As Integer
        Dim intRunning As Integer
        For intTry As Integer = 1 To 100
            intRunning = Process.GetProcesses().Count(Function(objProc) CommandLine(objProc.Id).Contains(strBase & "\App\Dropbox.exe"))
            If intRunning = intCount Then Exit For
            Thread.Sleep(100)
        Next
        Return intRunning
    End Function

    Private Function CommandLine(intId As Integer) As String
        Try
            Return File.ReadAllText("/proc/" & intId & "/cmdline")
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class

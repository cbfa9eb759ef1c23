' A stand-in for the Dropbox desktop client, which is not rebuilt here. It does only what the
' launcher needs of the client: where %APPDATA%\Dropbox\dropbox.db is missing, it creates it
' with the config table that the launcher writes into, then it runs until it is killed.
Module Dropbox

    Sub Main()

        ' Mono takes the application base from the last "/" of the path that the launcher starts,
        ' which ends in \App\Dropbox.exe, so System.Data.SQLite is loaded from beside this file.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(objSender, objArgs) Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(Assembly.GetEntryAssembly.Location)), New AssemblyName(objArgs.Name).Name & ".dll"))
        CreateSettings()
        Thread.Sleep(Timeout.Infinite)

    End Sub

    Private Sub CreateSettings()

        Dim strDb As String = Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), "Dropbox", "dropbox.db")

        If Not File.Exists(strDb) Then
            Directory.CreateDirectory(Path.GetDirectoryName(strDb))
            Using objSQLConn As New SQLiteConnection("Data Source=" & strDb & ";")
                objSQLConn.Open()
                Using objSQLCmd As SQLiteCommand = objSQLConn.CreateCommand
                    objSQLCmd.CommandText = "CREATE TABLE config (key TEXT PRIMARY KEY, value TEXT);"
                    objSQLCmd.ExecuteNonQuery()
                End Using
            End Using
        End If

    End Sub

End Module

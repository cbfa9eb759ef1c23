' Runs a sync client from a portable folder and keeps its settings beside the executable instead
' of in the user profile. Main fixes the base folder. LoadConfig reads optional name/value pairs
' from an XML file in that folder and builds every path from the base. LaunchDropbox then either
' runs first-time setup or starts the client at once. The path fields are set in LoadConfig, so it
' must run before the other members; the client is started with APPDATA and USERPROFILE redirected
' under Data, and its SQLite settings database is edited so the synced folder follows the base
' path.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Data.SQLite

Module DropboxPortable

    ''' <summary>
    ''' Holds the value saved by BackupDocsKey; RestoreDocsKey treats Nothing or empty as nothing to
    ''' write back.
    ''' </summary>
    Private strDocsKey As String
    ''' <summary>
    ''' Set by each RunDropbox call, so KillDropbox only ever reaches the most recently started
    ''' process.
    ''' </summary>
    Private procDropbox As Process
    Private strBasePath As String
    Private strConfigFile As String
    Private strProgramPath As String
    Private strDropboxPath As String
    Private strDataPath As String
    Private strDbPath As String
    Private strAppPath As String
    Private strDropboxExe As String

    ''' <summary>
    ''' Filled by LoadConfig; if a name appears twice in the XML, the later element's text wins.
    ''' </summary>
    Public Config As New NameValueCollection

    Sub Main()

        ' BaseDirectory ends in a backslash, and stripping it lets the later "\..." concatenations
        ' produce single separators.
        strBasePath = FixPath(System.AppDomain.CurrentDomain.BaseDirectory)
        strConfigFile = strBasePath & "\DropboxPortable.xml"

        LoadConfig()
        LaunchDropbox(strDropboxPath)

    End Sub


    Public Sub LoadConfig()

        If FileExists(strConfigFile) Then

            Try
                Dim docConfig As New XmlDocument
                docConfig.Load(strConfigFile)

                Dim nodeList As XmlNodeList = docConfig.GetElementsByTagName("config")

                Dim node As XmlNode
                For Each node In nodeList
                    ' An element without a name attribute throws here, and the empty Catch then
                    ' skips it and every element after it.
                    Config.Item(node.Attributes("name").InnerText) = node.InnerText
                Next

            Catch ex As Exception
            End Try

            ' A relative DropboxPath is resolved against the base, e.g. base E:\Portable with
            ' "..\Sync" gives E:\Sync; an absolute value passes through Path.Combine unchanged.
            strDropboxPath = If(Config("DropboxPath") <> Nothing, FixPath(System.IO.Path.GetFullPath(System.IO.Path.Combine(strBasePath, Config("DropboxPath")))), strBasePath & "\Dropbox")

        Else
            strDropboxPath = strBasePath & "\Dropbox"
        End If

        strProgramPath = strBasePath & "\App"
        strDataPath = strBasePath & "\Data"
        ' The profile part of APPDATA is cut off and the rest is hung under Data, e.g. APPDATA
        ' C:\Users\X\AppData\Roaming and USERPROFILE C:\Users\X give Data\AppData\Roaming.
        strAppPath = strDataPath & FixPath(Environment.GetEnvironmentVariable("APPDATA").Replace(Environment.GetEnvironmentVariable("USERPROFILE"), ""))
        strDbPath = strAppPath & "\Dropbox\dropbox.db"
        strDropboxExe = strProgramPath & "\Dropbox.exe"

    End Sub

    Public Sub LaunchDropbox(strPath As String)

        If Not FolderExists(strDataPath) Then
            Try
                Directory.CreateDirectory(strDataPath)
            Catch e As Exception
                MsgBox("A problem occurred while trying to create the Data folder. Please manually create the folder below and then press OK to continue." & vbCrLf & vbCrLf & strDataPath, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "DropboxPortable Error")
            End Try
        End If

        ' A database left under a different relative path inside Data is copied into the expected
        ' place before deciding whether setup is needed.
        If Not FileExists(strDbPath) Then
            SearchAndCopy()
        End If

        ' No settings database means first run: setup starts the client, then it is stopped so the
        ' folder path can be written into the new database.
        If Not FileExists(strDbPath) Then

            ' The DocFolderPaths value is read before the client starts and written back once
            ' setup has stopped it.
            BackupDocsKey()
            RunDropbox()

            Dim dblStart As Double
            Dim strIntro As String

            ' Timer is in seconds; a dismissal in under 5 seconds is taken as accidental and the
            ' prompt is shown again with a warning prefix.
            dblStart = Timer
            Do
                MsgBox(strIntro & _
                "Welcome to DropboxPortable " & Assembly.GetExecutingAssembly.GetName.Version.ToString & "." & vbCrLf & vbCrLf & _
                "IMPORTANT: Please pay careful attention to these instructions! DO NOT CLOSE THIS PROMPT YET!" & vbCrLf & vbCrLf & _
                "In just a moment, the Dropbox setup will launch. Please fill in your information, but STOP as soon as you get to the ""Welcome to Dropbox, XXXX!"" page!" & vbCrLf & vbCrLf & _
                "At this point, you will press OK on this box, Dropbox will restart, and everything will start syncing. You should only see this message once.", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "DropboxPortable Setup")
                If Timer - dblStart >= 5 Then Exit Do
                strIntro = "Looks like you may have accidentally closed the VERY IMPORTANT MESSAGE. Let's try this again..." & vbCrLf & vbCrLf
            Loop

            ' The client must be stopped before the registry value is written back and before its
            ' database is edited.
            KillDropbox()
            RestoreDocsKey()

            Dim blnDropboxPath As Boolean = False
            Try
                Directory.CreateDirectory(strPath)
                blnDropboxPath = True
            Catch f As Exception
                MsgBox(f.ToString)
            End Try

            If Not blnDropboxPath Then
                Do
                    If MsgBox("A problem occurred while trying to create your Dropbox folder. Please manually create the folder below and then press OK to continue." & vbCrLf & vbCrLf & strPath, MsgBoxStyle.Critical + MsgBoxStyle.OkCancel + MsgBoxStyle.SystemModal, "DropboxPortable Error") = MsgBoxResult.Cancel Then
                        ' Deleting the database on cancel makes the next launch go through setup
                        ' again.
                        KillDropbox(strDbPath)
                        Exit Sub
                    End If
                Loop Until FolderExists(strPath)
            End If

            ' The path is written while the client is stopped, so the restart below reads the new
            ' folder.
            UpdateDbPath(strDbPath, strPath)
            RunDropbox()

            MsgBox("In just a moment, Dropbox will be running again and your files will begin syncing to your portable device." & vbCrLf & vbCrLf & "Should you have any problems, please contact the developer at developer@mail.example", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "DropboxPortable Setup")


        Else
            ' With an existing database, a missing folder stops the launch rather than creating an
            ' empty folder for the client to sync against.
            If Not FolderExists(strPath) Then
                MsgBox("The Dropbox folder was not found: " & vbCrLf & vbCrLf & strPath & vbCrLf & vbCrLf & "Dropbox will now close. Please correct this problem manually and try again." & vbCrLf & vbCrLf & "WARNING: If you create this as an empty directory, you will potentially lose everything that is currently in your Dropbox.", MsgBoxStyle.Critical, "DropboxPortable Error")
            Else
                ' Rewriting the path on every launch keeps it matching the base folder when the
                ' portable drive shows up under another letter.
                UpdateDbPath(strDbPath, strPath)
                RunDropbox()
            End If
        End If

    End Sub

    Public Sub RunDropbox()

        Try
            If Not FolderExists(strAppPath) Then Directory.CreateDirectory(strAppPath)

            Dim startInfo As New ProcessStartInfo

            ' EnvironmentVariables only reach the child when UseShellExecute is False, which is
            ' why that flag is set below.
            startInfo.EnvironmentVariables("APPDATA") = strAppPath
            startInfo.EnvironmentVariables("USERPROFILE") = strDataPath

            startInfo.FileName = strDropboxExe
            startInfo.UseShellExecute = False

            procDropbox = Process.Start(startInfo)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "DropboxPortable Error")
        End Try

    End Sub

    ''' <summary>
    ''' A client that RunDropbox did not start, or that has already exited, is not killed. Errors
    ''' while deleting the optional file are ignored.
    ''' </summary>
    Public Sub KillDropbox(Optional strRemoveFile As String = "")

        If procDropbox IsNot Nothing AndAlso Not procDropbox.HasExited Then procDropbox.Kill()

        If strRemoveFile <> "" Then
            Try
                File.Delete(strRemoveFile)
            Catch ex As Exception
            End Try
        End If

    End Sub

    Public Sub SearchAndCopy()
        Dim strFiles() As String
        ' Throws if Data is missing, which is why LaunchDropbox tries to create Data first; only
        ' the first match returned is used.
        strFiles = Directory.GetFiles(strDataPath, "dropbox.db", SearchOption.AllDirectories)
        If strFiles.Length > 0 Then
            Dim infMyFile As DirectoryInfo = New DirectoryInfo(strFiles(0))
            Dim infTargetDirectory As DirectoryInfo = New DirectoryInfo(strDbPath)
            ' Copies the whole folder holding the found database, subfolders included, without
            ' overwriting files already in the target.
            CopyFilesRecursive(infMyFile.Parent.FullName, infTargetDirectory.Parent.FullName, True, False)
        End If
    End Sub

    Public Sub BackupDocsKey()

        Try
            ' If the key is absent, OpenSubKey returns Nothing and the following call throws into
            ' the empty Catch, leaving strDocsKey unset.
            Dim objDoc As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\DocFolderPaths")
            strDocsKey = objDoc.GetValue(Environment.UserName)
            objDoc.Close()
        Catch ex As Exception
        End Try

    End Sub

    Public Sub RestoreDocsKey()

        ' In Visual Basic, Nothing compares equal to "", so a failed backup also skips the
        ' restore.
        If strDocsKey = "" Then Exit Sub

        Try
            Dim objDoc As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\DocFolderPaths", True)
            objDoc.SetValue(Environment.UserName, strDocsKey)
            objDoc.Close()
        Catch ex As Exception
        End Try

    End Sub

    Public Sub UpdateDbPath(strDb As String, strPath As String)

        Try
            Dim objSQLCmd As SQLiteCommand
            Dim objSQLConn As SQLiteConnection
            Dim strFixed As String = Convert.ToBase64String(StrToByteArray("V" & System.Text.RegularExpressions.Regex.Replace(strPath.Replace("\", "\u005C"), "[^\x00-\x7F]", Function(m) "\u" & AscW(m.Value).ToString("X4")) & vbLf & "p1" & vbLf & "."))

            objSQLConn = New SQLiteConnection

            ' End stops the whole process after killing the client, so no later step of
            ' LaunchDropbox runs.
            If Not FileExists(strDb) Then
                MsgBox("DropboxPortable could not find the Dropbox settings. Please report this problem to the developer. DropboxPortable will now abort.", MsgBoxStyle.Critical, "DropboxPortable Error")
                KillDropbox()
                End
            End If

            objSQLConn.ConnectionString = "Data Source=" & strDb & ";"
            objSQLConn.Open()

            objSQLCmd = objSQLConn.CreateCommand
            objSQLCmd.Parameters.AddWithValue("@value", strFixed)

            ' Inserting is tried first; if it throws, such as when the key is already stored, the
            ' existing row is updated with the same parameter.
            Try
                objSQLCmd.CommandText = "INSERT INTO config (key, value) VALUES ('dropbox_path', @value);"
                objSQLCmd.ExecuteNonQuery()
            Catch ex As Exception
                Try
                    objSQLCmd.CommandText = "UPDATE config SET value = @value WHERE key = 'dropbox_path';"
                    objSQLCmd.ExecuteNonQuery()
                Catch f As Exception
                    MsgBox(f.ToString)
                End Try
            End Try

            objSQLCmd.Dispose()
            objSQLConn.Close()
        Catch e As Exception
            MsgBox(e.ToString)
        End Try

    End Sub

    Public Function StrToByteArray(ByVal strString As String) As Byte()
        Try
            Dim objEncoding As New ASCIIEncoding
            ' ASCII encoding loses nothing here because UpdateDbPath has already escaped every
            ' non-ASCII character.
            Return objEncoding.GetBytes(strString)
        Catch ex As Exception
            Return New Byte(-1) {}
        End Try
    End Function

    ''' <summary>
    ''' Returns False rather than throwing for paths FileInfo rejects, as well as for files that are
    ''' absent.
    ''' </summary>
    Public Function FileExists(ByVal strFileFullPath As String) As Boolean
        Try
            Dim infoTempFile As FileInfo = New FileInfo(strFileFullPath)
            Return infoTempFile.Exists
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function FolderExists(ByVal strFolderPath As String) As Boolean
        Try
            Dim infoFolder As DirectoryInfo = New DirectoryInfo(strFolderPath)
            Return infoFolder.Exists
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function FixPath(ByVal strPath As String) As String
        ' Strips trailing backslashes and double quotes one at a time, e.g. C:\App\" becomes
        ' C:\App.
        Do Until strPath.Substring(strPath.Length - 1) <> "\" And strPath.Substring(strPath.Length - 1) <> ControlChars.Quote
            strPath = strPath.Substring(0, strPath.Length - 1)
        Loop
        Return strPath
    End Function

    ''' <summary>
    ''' True for "XP" and for "VISTA", which GetOS returns for every NT 6.x version.
    ''' </summary>
    Public Function SupportedOS() As Boolean
        Dim strOS As String = GetOS()
        Return (strOS = "XP" Or strOS = "VISTA")
    End Function

    Public Function GetOS() As String
        Dim OSInfo As System.OperatingSystem = System.Environment.OSVersion
        Select Case OSInfo.Platform
            Case PlatformID.Win32Windows
                ' On the Win32Windows platform, the minor version number tells the releases apart:
                ' 0, 10 or 90.
                Select Case OSInfo.Version.Minor
                    Case 0
                        Return "95"
                    Case 10
                        If OSInfo.Version.Revision.ToString() = "2222A" Then
                            Return "98SE"
                        Else
                            Return "98"
                        End If
                    Case 90
                        Return "ME"
                End Select
            Case PlatformID.Win32NT
                Select Case OSInfo.Version.Major
                    Case 3
                        Return "NT3.51"
                    Case 4
                        Return "NT4.0"
                    Case 5
                        If OSInfo.Version.Minor = 0 Then
                            Return "2000"
                        ElseIf OSInfo.Version.Minor = 1 Then
                            Return "XP"
                        ElseIf OSInfo.Version.Minor = 2 Then
                            Return "Server 2003"
                        End If
                        ' An NT 5.x minor version other than 0, 1 or 2 leaves the Select and falls
                        ' through to the Unknown result.
                        Exit Select
                    Case 6
                        Return "VISTA"
                End Select
        End Select
        Return "Unknown" + " (" + OSInfo.Version.ToString() + ")"
    End Function

    ''' <summary>
    ''' Trailing separators are added first so target paths can be built by plain concatenation;
    ''' subfolders are copied before the files at this level.
    ''' </summary>
    Public Sub CopyFilesRecursive(ByVal strSourceDir As String, ByVal strTargetDir As String, Optional ByVal blnRecursive As Boolean = True, Optional ByVal blnOverwrite As Boolean = False)
        If Not strSourceDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            strSourceDir = strSourceDir + System.IO.Path.DirectorySeparatorChar
        End If
        If Not strTargetDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            strTargetDir = strTargetDir + System.IO.Path.DirectorySeparatorChar
        End If
        Dim intSeparatorPos As Integer
        Dim intLoop As Integer
        If blnRecursive Then
            Dim strDirectories() As String = System.IO.Directory.GetDirectories(strSourceDir)
            For intLoop = 0 To strDirectories.GetUpperBound(0)
                ' The name is taken after the last directory separator, so subfolders are
                ' recreated under the target with the same names.
                intSeparatorPos = strDirectories(intLoop).LastIndexOf(System.IO.Path.DirectorySeparatorChar)
                Dim strDirName As String = strDirectories(intLoop).Substring(intSeparatorPos + 1, strDirectories(intLoop).Length - (intSeparatorPos + 1))
                System.IO.Directory.CreateDirectory(strTargetDir + strDirName)
                CopyFilesRecursive(strDirectories(intLoop), strTargetDir + strDirName, blnRecursive, blnOverwrite)
            Next
        End If
        Dim strFiles() As String = System.IO.Directory.GetFiles(strSourceDir)
        For intLoop = 0 To strFiles.GetUpperBound(0)
            intSeparatorPos = strFiles(intLoop).LastIndexOf(System.IO.Path.DirectorySeparatorChar)
            Dim strFileName As String = strFiles(intLoop).Substring(intSeparatorPos + 1, strFiles(intLoop).Length - (intSeparatorPos + 1))
            Try
                ' Copies without overwriting first, and only when that throws and blnOverwrite is
                ' True is the copy retried with overwrite.
                System.IO.File.Copy(strFiles(intLoop), strTargetDir + strFileName, False)
            Catch ex As Exception
                If blnOverwrite Then
                    System.IO.File.Copy(strFiles(intLoop), strTargetDir + strFileName, True)
                End If
            End Try
        Next
    End Sub

End Module

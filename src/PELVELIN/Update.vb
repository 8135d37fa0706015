Imports System.IO
Imports System.Xml
Imports System.Threading

Namespace PELVELIN
Public Class Update
#Region " Member Data "
    Private mUpdateDir As String
    Private mLocalUpdateFile As String
    Private mRemoteUpdateFile As String
    Private mUpdateDoc As XmlDocument
    Private mUpdateInfo As UpdateInfo
    Private mCallback As AsyncCallback
    Private mSynchronous As Boolean
    Private Const DEFAULT_UPDATE_XML_FILE As String = "Update.xml"
    Private Const UPDATE_EXE_FILE As String = "FileUpdater.exe"
    Private Const UPDATE_VBS_FILE As String = "Update.vbs"
    Private Const SHORTCUT_FILE As String = "StartApp.lnk"
#End Region

#Region " UpdateInfo Class "
    '* Represents the information in the Update.XML file obtained during
    '* each successful update.
    Public Class UpdateInfo
        '* Constructor - Creates a new UpdateInfo object.
        Public Sub New(ByVal remoteRootPath As String, ByVal localRootPath As String, ByVal restart As Boolean, ByVal startApp As String)
            mAppPath = startApp
            mRestart = restart
            mRemotePath = FixDirectoryName(remoteRootPath)
            mLocalPath = FixDirectoryName(localRootPath)
            mFileList = New FileList(mRemotePath, mLocalPath)
        End Sub

        '* Property that returns the list of files to update.
        Public ReadOnly Property Files() As FileList
            Get
                Return mFileList
            End Get
        End Property

        '* Parses a commma-delimited string of stations and creates a list of
        '* station name suitable for comparison.  If all stations are to be
        '* updated, the string should contain ALL.
        Public Sub SetStations(ByVal stationList As String)
            Dim i As Integer

            '* Parse the station list.
            mStations = stationList.ToUpper.Split(",")

            '* Convert all station IDs to "STATION#" for use in comparisons.
            For i = 0 To mStations.Length - 1
                mStations(i) = mStations(i).Trim()
                If Val(mStations(i)) Then mStations(i) = "STATION" & mStations(i)
            Next
        End Sub

        '* Property that returns the list of stations to be updated.
        Public ReadOnly Property Stations() As String()
            Get
                Return mStations
            End Get
        End Property

        '* Property that returns whether or not the application should be
        '* closed to complete the update.
        Public ReadOnly Property RestartRequired() As Boolean
            Get
                Return mRestart
            End Get
        End Property

        '* Property that returns the remote root path.
        Public ReadOnly Property RemoteRootPath() As String
            Get
                Return mRemotePath
            End Get
        End Property

        '* Property that returns the local root path.
        Public ReadOnly Property LocalRootPath() As String
            Get
                Return mLocalPath
            End Get
        End Property

        '* Property that returns the program to auto-run to re-start the
        '* application when the application is closed.
        Public ReadOnly Property Application() As String
            Get
                Return mAppPath
            End Get
        End Property

        Private mRestart As Boolean
        Private mRemotePath As String
        Private mLocalPath As String
        Private mAppPath As String
        Private mStations() As String

        '* Adds a trailing path separator character to the directory name
        '* if not present.
        Private Function FixDirectoryName(ByVal dirName As String) As String
            If Not dirName.EndsWith(Path.DirectorySeparatorChar) Then dirName &= Path.DirectorySeparatorChar
            Return dirName
        End Function

        Private mFileList As FileList
    End Class
#End Region

#Region " FileList Class and Internal FilePair Class "
    '* Represents a list of FilePair objects.
    Public Class FileList
        Inherits CollectionBase

        '* Internal class that encapsulates a FilePair object.
        Public Class FilePair
            Public Command As FileList.ECommand
            Public RemoteFile As String
            Public LocalFile As String
            Public NewName As String
        End Class

        '* Various commands to the FileUpdater.
        Public Enum ECommand
            Invalid = -1
            Copy = 0
            Delete = 1
            Rename = 2
            MkDir = 3
            Execute = 4
        End Enum

        '* Constructor - Create a new file list.
        Public Sub New(ByVal remoteRoot As String, ByVal localRoot As String)
            mRemoteRoot = remoteRoot
            mLocalRoot = localRoot
        End Sub

        '* Adds a new FilePair object to the file list.  If the path is not
        '* fully qualified the root path is inserted before the file name.
        Public Sub Add(ByVal command As ECommand, ByVal remoteFile As String, _
            ByVal localFile As String, ByVal newName As String)
            Dim item As FilePair

            If Not remoteFile Is Nothing AndAlso Not Path.IsPathRooted(remoteFile) Then
                remoteFile = mRemoteRoot & remoteFile
            End If

            If Not localFile Is Nothing Then
                If Not Path.IsPathRooted(localFile) Then
                    localFile = mLocalRoot & localFile
                End If
                If Directory.Exists(localFile) Then
                    localFile = localFile.TrimEnd(New Char() {"\"c}) & "\"
                    If command = ECommand.Delete Then localFile &= "*.*"
                End If
            End If

            item = New FilePair
            item.Command = command
            item.RemoteFile = remoteFile
            item.LocalFile = localFile
            item.NewName = newName
            Me.List.Add(item)
        End Sub

        '* Returns the indexed FilePair entry from this file list.
        Default Public ReadOnly Property Item(ByVal index As Integer) As FilePair
            Get
                Return DirectCast(Me.List.Item(index), FilePair)
            End Get
        End Property

        Private mRemoteRoot As String
        Private mLocalRoot As String
    End Class
#End Region

    '* Custom Exception class.
    Public Class UpdateException
        Inherits Exception

        '* Constructor that takes a message string.
        Public Sub New(ByVal msg As String)
            MyBase.New(msg)
        End Sub
    End Class

#Region " Public Methods "
    '* Perform self update.
    Public Sub DoUpdate(ByVal updateDirectory As String)
        DoUpdate(updateDirectory, Nothing, Nothing)
    End Sub

    '* Perform remote software update and callback when complete.
    Public Sub DoUpdate(ByVal localUpdateDir As String, _
        ByVal remoteUpdateDir As String, ByVal updateXmlFile As String)
        DoUpdate(localUpdateDir, remoteUpdateDir, updateXmlFile, Nothing)
    End Sub

    '* Perform remote software update and callback when complete.
    Public Sub DoUpdate(ByVal localUpdateDir As String, _
        ByVal remoteUpdateDir As String, ByVal updateXmlFile As String, _
        ByVal callback As AsyncCallback)
        mCallback = callback

        '* Set the path to the Update.vbs file.
        mUpdateDir = localUpdateDir
        If mUpdateDir Is Nothing Then mUpdateDir = "."
        mUpdateDir = Path.GetFullPath(mUpdateDir)
        If Not mUpdateDir.EndsWith(Path.DirectorySeparatorChar) Then
            mUpdateDir &= Path.DirectorySeparatorChar
        End If

        If updateXmlFile Is Nothing Then _
            updateXmlFile = DEFAULT_UPDATE_XML_FILE

        mLocalUpdateFile = mUpdateDir & updateXmlFile
        If Not remoteUpdateDir Is Nothing Then
            If Not remoteUpdateDir.EndsWith(Path.DirectorySeparatorChar) Then
                remoteUpdateDir &= Path.DirectorySeparatorChar
            End If
            mRemoteUpdateFile = remoteUpdateDir & updateXmlFile
        End If

        mSynchronous = (mCallback Is Nothing)
        If mSynchronous Then
            DoUpdateAsync()
        Else
            Dim thread As New Thread(AddressOf DoUpdateAsync)
            thread.IsBackground = True
            thread.Start()
        End If
    End Sub
#End Region

#Region " Private Methods "
    Private Sub DoUpdateAsync()
        Dim updaterFile As String
        Dim xmlFile As String = Nothing
        Try
            '* Load the local Update.xml file.
            If Not File.Exists(mLocalUpdateFile) Then _
                Throw New Exception("Cannot find local update file: " & mLocalUpdateFile)
            mUpdateDoc = New XmlDocument
            xmlFile = mLocalUpdateFile
            mUpdateDoc.Load(xmlFile)

            '* See if we need to update.
            SetRemoteUpdateFilename()
            If Me.IsUpdateRequired Then

                '* Load the remote Update.xml file.
                xmlFile = mRemoteUpdateFile
                mUpdateDoc.Load(xmlFile)

                '* Parse file and generate the update paths and file lists.
                GetUpdateInfo()

                '* See if we need to update just this station.
                If Me.IsStationListed Then

                    '* Generate the Update.vbs file.
                    GenerateUpdateScript(mUpdateInfo.RestartRequired)

                    '* See if there is an updated FileUpdater.exe.  If
                    '* so, replace the one in the working folder.
                    updaterFile = Path.GetDirectoryName(mRemoteUpdateFile) & _
                        Path.DirectorySeparatorChar & UPDATE_EXE_FILE
                    If File.Exists(updaterFile) Then
                        File.Copy(updaterFile, mUpdateDir & UPDATE_EXE_FILE, True)
                    End If

                    '* Start the FileUpdater.
                    If mUpdateInfo.RestartRequired Then
                        ExecuteExternalUpdate()
                    Else
                        Dim proc As Process
                        proc = Process.Start(mUpdateDir & UPDATE_VBS_FILE)
                        proc.WaitForExit()
                        If proc.ExitCode Then _
                            Err.Raise(proc.ExitCode, mUpdateDir & UPDATE_VBS_FILE)
                    End If
                End If
            End If
        Catch ex As XmlException
            Dim msg As String = "Invalid update file: " & xmlFile & vbCrLf & ex.Message
            If mSynchronous Then
                Throw New UpdateException(msg)
            Else
                MsgBox(msg, MsgBoxStyle.Critical, Nothing)
            End If
        Catch ex As Exception
            Dim msg As String = "Update failed! " & ex.Message
            If Not ex.InnerException Is Nothing Then msg &= ex.InnerException.Message
            If Not ex.Source Is Nothing Then msg &= vbCrLf & "Source: " & ex.Source
            If mSynchronous Then
                Throw New UpdateException(msg)
            Else
                MsgBox(msg, MsgBoxStyle.Critical, Nothing)
            End If
        Finally
            If Not mCallback Is Nothing Then mCallback(Nothing)
        End Try
    End Sub

    '* Compares the modification date of the local version of Update.xml with
    '* the remote version to see if an update is required.
    Private Function IsUpdateRequired() As Boolean
        If My.Computer.Network.IsAvailable Then
            Dim localModDate As DateTime = File.GetLastWriteTime(mLocalUpdateFile)
            Dim remoteModDate As DateTime
            Try
                remoteModDate = File.GetLastWriteTime(mRemoteUpdateFile)
            Catch ex As Exception
                Throw New Exception("Cannot get file information from: " & _
                    mRemoteUpdateFile & ". " & ex.Message)
            End Try
            Return Not localModDate.Equals(remoteModDate)
        Else
            Return False
        End If
    End Function

    '* See if the local machine is on the list of stations to update.
    Private Function IsStationListed() As Boolean
        Dim bYes As Boolean
        If mUpdateInfo.Stations Is Nothing OrElse mUpdateInfo.Stations.Length = 0 OrElse _
            mUpdateInfo.Stations(0).Equals("ALL") Then
            '* If no station name(s) supplied or "ALL" then 
            '* include all stations.
            bYes = True
        Else
            Dim machineName As String = My.Computer.Name.ToUpper
            Dim stationName As String
            For Each stationName In mUpdateInfo.Stations
                If machineName.Contains(stationName) Then
                    bYes = True
                    Exit For
                End If
            Next
            If Not bYes Then ValidateFileDate()
        End If
        Return bYes
    End Function

    '* Sets the last write date of the local version of the Update.XML
    '* file to match the remote version.  This circumvents the program
    '* attempting to update the remote machine during every subsequent
    '* execution.
    Private Sub ValidateFileDate()
        File.SetLastWriteTime(mLocalUpdateFile, File.GetLastWriteTime(mRemoteUpdateFile))
    End Sub

    '* Gets the path information for the remote network folder and append
    '* the local update file name if the remote update file name was not set.
    Private Sub SetRemoteUpdateFilename()
        If mRemoteUpdateFile Is Nothing Then
            mRemoteUpdateFile = GetAttribute("rootdir", "remote")
            If Not mRemoteUpdateFile.EndsWith(Path.DirectorySeparatorChar) Then
                mRemoteUpdateFile &= Path.DirectorySeparatorChar
            End If
            mRemoteUpdateFile &= Path.GetFileName(mLocalUpdateFile)
        End If
    End Sub

    '* Parses the UpdateInfo object from the UpdateXml document.  If the
    '* required information is missing then an XmlException is thrown.
    Private Sub GetUpdateInfo()
        Dim node As XmlNode
        Dim attr As XmlAttribute
        Dim files As XmlNodeList
        Dim elem As XmlNode
        Dim restart As Boolean
        Dim app As String = Nothing

        '* First, retrieve the <update> root element.
        node = mUpdateDoc.DocumentElement
        If node Is Nothing OrElse node.Name <> "update" Then _
            Throw New XmlException("The root element is missing")

        '* Get the restart attribute and, if true, set the start app.
        attr = node.Attributes("restart")
        restart = (Not attr Is Nothing AndAlso CBool(attr.Value))
        If restart Then
            '* Make sure the startapp attribute is present.
            '* Generate the full path relative to the working directory.
            app = node.Attributes("startapp").Value
            If Not Path.IsPathRooted(app) Then
                app = Path.GetFullPath(".") & Path.DirectorySeparatorChar & app
            End If
        End If

        mUpdateInfo = New UpdateInfo(GetAttribute("rootdir", "remote"), _
            GetAttribute("rootdir", "local"), restart, app)

        '* If a list of stations was provided or ALL then get it.
        attr = node.Attributes("stations")
        If Not attr Is Nothing Then
            mUpdateInfo.SetStations(attr.Value)
        End If

        '* Now parse each nested <file> element.
        files = mUpdateDoc.DocumentElement.SelectNodes("file")
        If Not files Is Nothing Then
            For Each elem In files
                Dim cmd As FileList.ECommand
                Dim sCmd As String
                Dim localFile, remoteFile, newName As String

                Try
                    sCmd = GetAttribute(elem, "cmd")
                Catch ex As XmlException
                    sCmd = Nothing
                End Try

                '* Convert a command string into an ECommand value.
                If sCmd Is Nothing Then
                    '* Allow for backward compatibility.
                    cmd = FileList.ECommand.Copy
                Else
                    Try
                        cmd = [Enum].Parse(GetType(FileList.ECommand), sCmd, True)
                    Catch ex As Exception
                        cmd = FileList.ECommand.Invalid
                    End Try
                End If

                If cmd <> FileList.ECommand.Invalid Then
                    If cmd <> FileList.ECommand.Execute Then
                        localFile = GetAttribute(elem, "local")
                    Else
                        localFile = Nothing
                    End If
                    remoteFile = localFile
                    newName = Nothing

                    Select Case cmd
                        Case FileList.ECommand.Copy
                            remoteFile = GetAttribute(elem, "remote")

                        Case FileList.ECommand.Rename
                            newName = GetAttribute(elem, "newname")

                        Case FileList.ECommand.Execute
                            '* Either local or remote to be accepted.
                            Try
                                remoteFile = GetAttribute(elem, "remote")
                            Catch ex As Exception
                                Try
                                    localFile = GetAttribute(elem, "local")
                                Catch exx As Exception
                                    Throw New XmlException("The Execute command is missing a parameter")
                                End Try
                            End Try
                    End Select

                    mUpdateInfo.Files.Add(cmd, remoteFile, localFile, newName)
                End If
            Next
        End If
    End Sub

    '* Generate a script file that updates the files.
    Private Sub GenerateUpdateScript(ByVal restart As Boolean)
        Dim SW As StreamWriter = Nothing
        Dim indent As Integer = 0
        Dim sCopyCmd As String
        Dim sDelCmd As String
        Dim sDirCmd As String
        Dim sRenCmd As String
        Dim sExeCmd As String
        Dim col As Collection
        Dim file As FileList.FilePair

        Try
            SW = New StreamWriter(mUpdateDir & UPDATE_VBS_FILE, False)
            SW.WriteLine(Space(indent) & "Option Explicit")
            SW.WriteLine(Space(indent) & "On Error Resume Next")
            SW.WriteLine(Space(indent) & "'")
            SW.WriteLine(Space(indent) & "' Script generated automatically by " & _
                My.Application.Info.ProductName & " Version " & My.Application.Info.Version.ToString)
            SW.WriteLine(Space(indent) & "' " & My.Application.Info.Copyright)
            SW.WriteLine(Space(indent) & "'")
            SW.WriteLine(Space(indent) & "Dim WshShell, oShellLink, fso")
            SW.WriteLine(Space(indent) & "Set WshShell = WScript.CreateObject(""WScript.Shell"")")
            SW.WriteLine(Space(indent) & "Set fso = WScript.CreateObject(""Scripting.FileSystemObject"")")

            sCopyCmd = "fso.CopyFile ""{0}"", ""{1}"""
            sDelCmd = "fso.DeleteFile ""{0}"""
            sRenCmd = "fso.Rename ""{0}"", ""{1}"""
            sDirCmd = "fso.CreateFolder ""{0}"""
            sExeCmd = "Err = WshShell.Run(""""""{0}"""""", 1, true)"

            col = New Collection
            For Each file In mUpdateInfo.Files
                SW.WriteLine(Space(indent) & "If Err = 0 Then")
                Select Case file.Command
                    Case FileList.ECommand.Copy, FileList.ECommand.Rename
                        indent += 2
                        If Not col.Contains(file.LocalFile) Then
                            col.Add(file.LocalFile, file.LocalFile)
                            SW.WriteLine(Space(indent) & _
                                String.Format("ClearReadOnlyFlags ""{0}""", ScriptLiteral(file.LocalFile)))
                        End If
                        If file.Command = FileList.ECommand.Copy Then
                            SW.WriteLine(Space(indent) & _
                                String.Format(sCopyCmd, ScriptLiteral(file.RemoteFile), ScriptLiteral(file.LocalFile)))
                        Else
                            SW.WriteLine(Space(indent) & _
                                String.Format(sRenCmd, ScriptLiteral(file.LocalFile), ScriptLiteral(file.NewName)))
                        End If
                        indent -= 2

                    Case FileList.ECommand.Delete
                        indent += 2
                        SW.WriteLine(Space(indent) & String.Format(sDelCmd, ScriptLiteral(file.LocalFile)))
                        indent -= 2

                    Case FileList.ECommand.MkDir
                        indent += 2
                        SW.WriteLine(Space(indent) & _
                            String.Format("If Not fso.FolderExists(""{0}"") Then", ScriptLiteral(file.LocalFile)))
                        indent += 2
                        SW.WriteLine(Space(indent) & String.Format(sDirCmd, ScriptLiteral(file.LocalFile)))
                        indent -= 2
                        SW.WriteLine(Space(indent) & "End If")
                        indent -= 2

                    Case FileList.ECommand.Execute
                        indent += 2
                        If file.LocalFile Is Nothing Then
                            SW.WriteLine(Space(indent) & String.Format(sExeCmd, ScriptLiteral(file.RemoteFile)))
                        Else
                            SW.WriteLine(Space(indent) & String.Format(sExeCmd, ScriptLiteral(file.LocalFile)))
                        End If
                        indent -= 2

                End Select
                SW.WriteLine(Space(indent) & "End If")
            Next

            '* Copy Update.xml to the local folder.
            SW.WriteLine(Space(indent) & "If Err = 0 Then")
            indent += 2
            SW.WriteLine(Space(indent) & _
                String.Format("ClearReadOnlyFlags ""{0}""", ScriptLiteral(mLocalUpdateFile)))
            SW.WriteLine(Space(indent) & _
                String.Format(sCopyCmd, ScriptLiteral(mRemoteUpdateFile), ScriptLiteral(mLocalUpdateFile)))
            If restart Then
                SW.WriteLine(Space(indent) & "If Err = 0 Then")
                indent += 2
                SW.WriteLine(Space(indent) & _
                    String.Format("Set oShellLink = WshShell.CreateShortcut(""{0}"")", ScriptLiteral(mUpdateDir & SHORTCUT_FILE)))
                SW.WriteLine(Space(indent) & _
                    String.Format("oShellLink.TargetPath = ""{0}""", ScriptLiteral(mUpdateInfo.Application)))
                SW.WriteLine(Space(indent) & _
                    String.Format("oShellLink.WorkingDirectory = ""{0}""", ScriptLiteral(Path.GetDirectoryName(mUpdateInfo.Application))))
                SW.WriteLine(Space(indent) & _
                    String.Format("ClearReadOnlyFlags ""{0}""", ScriptLiteral(mUpdateDir & SHORTCUT_FILE)))
                SW.WriteLine(Space(indent) & "oShellLink.Save")
                SW.WriteLine(Space(indent) & "If Err = 0 Then")
                indent += 2
                SW.WriteLine(Space(indent) & _
                    String.Format("WshShell.Run """"""{0}"""""", 1, false", ScriptLiteral(mUpdateDir & SHORTCUT_FILE)))
                indent -= 2
                SW.WriteLine(Space(indent) & "End If")
                indent -= 2
                SW.WriteLine(Space(indent) & "End If")
            End If
            indent -= 2
            SW.WriteLine(Space(indent) & "End If")

            SW.WriteLine(Space(indent) & "Set fso = Nothing")
            SW.WriteLine(Space(indent) & "Set WshShell = Nothing")
            SW.WriteLine(Space(indent) & "WScript.Quit(Err)")

            SW.WriteLine(Space(indent) & "'")
            SW.WriteLine(Space(indent) & "Sub ClearReadOnlyFlags(path)")
            indent += 2
            SW.WriteLine(Space(indent) & "Dim file, folder")
            SW.WriteLine(Space(indent) & "If fso.FolderExists(path) Then")
            indent += 2
            SW.WriteLine(Space(indent) & "Set folder = fso.GetFolder(path)")
            SW.WriteLine(Space(indent) & "For Each file In folder.Files")
            indent += 2
            SW.WriteLine(Space(indent) & "ClearReadOnlyFlag(file)")
            indent -= 2
            SW.WriteLine(Space(indent) & "Next")
            indent -= 2
            SW.WriteLine(Space(indent) & "ElseIf fso.FileExists(path) Then")
            indent += 2
            SW.WriteLine(Space(indent) & "Set file = fso.GetFile(path)")
            SW.WriteLine(Space(indent) & "ClearReadOnlyFlag(file)")
            indent -= 2
            SW.WriteLine(Space(indent) & "End If")
            indent -= 2
            SW.WriteLine(Space(indent) & "End Sub")

            SW.WriteLine(Space(indent) & "'")
            SW.WriteLine(Space(indent) & "Sub ClearReadOnlyFlag(file)")
            indent += 2
            SW.WriteLine(Space(indent) & "If file.Attributes And 1 Then")
            indent += 2
            SW.WriteLine(Space(indent) & "file.Attributes = file.Attributes - 1")
            indent -= 2
            SW.WriteLine(Space(indent) & "End If")
            indent -= 2
            SW.WriteLine(Space(indent) & "End Sub")
        Finally
            If Not SW Is Nothing Then SW.Close()
        End Try
    End Sub

    '* Returns the text in a form that can stand inside a VBScript string
    '* literal.
    Private Function ScriptLiteral(ByVal value As String) As String
        If value Is Nothing Then Return value
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            If c = """"c Then
                sb.Append("""""")
            ElseIf AscW(c) < 32 Then
                sb.Append(""" & Chr(" & AscW(c).ToString() & ") & """)
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    '* Starts the updater if a software update is required.
    Private Sub ExecuteExternalUpdate()
        Dim exeFile As String = mUpdateDir & UPDATE_EXE_FILE
        Dim args As String

        args = """" & Process.GetCurrentProcess.Id.ToString & """ "
        args &= """Updating " & My.Application.Info.ProductName & " files..."" "
        args &= """" & mUpdateDir & UPDATE_VBS_FILE & """"
        Process.Start(exeFile, args)

        '* This will terminate the OS process and close the handle to the
        '* application GUI.
        If Process.GetCurrentProcess.CloseMainWindow Then
            Process.GetCurrentProcess.Close()
        Else
            Process.GetCurrentProcess.Kill()
        End If
    End Sub

    '* Returns the specified attribute from the specified XmlNode. 
    '* If the attribute is not present an XmlException is thrown.
    Private Function GetAttribute(ByVal xNode As XmlNode, ByVal attr As String) As String
        Dim xAttr As XmlAttribute = xNode.Attributes(attr)
        If xAttr Is Nothing Then _
            Throw New XmlException("The '" & attr & "' attribute is missing from the '" & _
                xNode.Name & "' node")
        Return xAttr.Value
    End Function

    '* Returns an attribute from the specified node in the update document.
    '* If the node or attribute is not present an XmlException is thrown.
    Private Function GetAttribute(ByVal node As String, ByVal attr As String) As String
        Dim xNode As XmlNode = mUpdateDoc.DocumentElement.SelectSingleNode(node)
        If xNode Is Nothing Then _
            Throw New XmlException("The '" & node & "' node is missing")
        Return GetAttribute(xNode, attr)
    End Function
#End Region
End Class
End Namespace

Imports System.Reactive.Subjects
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Cad
Imports Pdm
Imports SolbeLia.CustomWorks.Settings
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library

Namespace Profile

    ''' <summary>
    ''' The add-in's application: holds the active profile and runs its operations on CAD documents.
    ''' Each operation reports through feeds; a user's mistake ends in an Error feed and False.
    ''' </summary>
    Public Class Application
        Implements IObservable(Of IFeed)

        Private ReadOnly _host As IApplicationHost
        Private ReadOnly _feeds As New Subject(Of IFeed)
        Private ReadOnly _pendingTasks As New List(Of Action)
        Private _session As CadSession
        Private _vault As VaultClient
        Private _options As ServiceOptions
        Private _profile As XDocument
        Private _profilePath As String
        Private _activeMode As ModeDescriptor

        Public Sub New(host As IApplicationHost)
            _host = host
        End Sub

        Public ReadOnly Property ApplicationSettings As ApplicationSettings

        Public Function Subscribe(observer As IObserver(Of IFeed)) As IDisposable Implements IObservable(Of IFeed).Subscribe
            Return _feeds.Subscribe(observer)
        End Function

        Private Sub Report(level As TraceLevel, message As String)
            _feeds.OnNext(New Feed(level, message))
        End Sub

#Region "Lifecycle"

        Public Sub InitializeServices()
            _session = _host.GetService(Of CadSession)()
            _vault = _host.GetService(Of VaultClient)()
            _options = _host.GetService(Of ServiceOptions)()
        End Sub

        ''' <summary>
        ''' Loads the settings and activates the active profile when its file still exists.
        ''' </summary>
        Public Sub InitializeApplication()
            _ApplicationSettings = New ApplicationSettings
            Dim activeProfile = ApplicationSettings.ActiveProfile
            If File.Exists(activeProfile) Then
                ActivateProfile(activeProfile, False, False)
            End If
        End Sub

        ''' <summary>
        ''' Runs and clears the queued tasks, such as closing the documents an operation opened.
        ''' </summary>
        Public Sub RunPendingTasks()
            Dim tasks = _pendingTasks.ToArray()
            _pendingTasks.Clear()
            For Each task In tasks
                task.Invoke()
            Next
        End Sub

        Public Sub TerminateApplication()
            ActivateHomeMode()
            _profile = Nothing
        End Sub

        Public Sub TerminateServices()
            _session = Nothing
            _vault = Nothing
            _options = Nothing
        End Sub

#End Region

#Region "Profile and modes"

        ''' <summary>
        ''' Makes the profile at path the active one. A file that is gone or is no profile gives an
        ''' Error feed and changes nothing.
        ''' </summary>
        Public Sub ActivateProfile(path As String, activateDefaultMode As Boolean, interactive As Boolean)
            Dim profile As XDocument
            Try
                profile = XDocument.Load(path)
            Catch ex As Exception
                Report(TraceLevel.Error, String.Format("Profile '{0}' can't be activated: {1}", path, ex.Message))
                Return
            End Try

            If profile.Root.Name <> "Profile" Then
                Report(TraceLevel.Error, String.Format("'{0}' is no profile.", path))
                Return
            End If

            _profile = profile
            _profilePath = path
            _activeMode = Nothing
            ApplicationSettings.ActiveProfile = path
            Report(TraceLevel.Verbose, String.Format("Profile '{0}' activated.", path))
        End Sub

        ''' <summary>
        ''' Leaves the active mode.
        ''' </summary>
        Public Sub ActivateHomeMode()
            _activeMode = Nothing
        End Sub

        ''' <summary>
        ''' Finds an item by Id anywhere in the profile, else by Name inside the mode given (by Name or
        ''' Id) or in any mode, and within the table given; then activates the mode that holds it.
        ''' </summary>
        Private Function FindItem(kind As String, modeName As String, itemName As String, Optional tableName As String = Nothing) As XElement
            If _profile Is Nothing Then Throw New UserFriendlyException("No profile is active.")

            Dim item = _profile.Descendants(kind).FirstOrDefault(Function(e) e.@Id = itemName)
            If item Is Nothing Then
                Dim scopes = _profile.Root.Elements("Mode").Where(Function(m) IsNamed(m, modeName)).ToList()
                If scopes.Count = 0 Then Throw New UserFriendlyException(String.Format("Mode '{0}' not found.", modeName))
                If tableName IsNot Nothing Then scopes = scopes.Descendants("Table").Where(Function(t) IsNamed(t, tableName)).ToList()
                item = scopes.Descendants(kind).FirstOrDefault(Function(e) e.@Name = itemName)
            End If
            If item Is Nothing Then Throw New UserFriendlyException(String.Format("{0} '{1}' not found.", kind, itemName))

            Dim mode As New ModeDescriptor(item.Ancestors("Mode").First())
            If Not _host.CanActivateMode(mode) Then Throw New UserFriendlyException(String.Format("Mode '{0}' can't be activated.", mode.Element.@Name))
            _activeMode = mode
            Return item
        End Function

        ''' <summary>
        ''' True when no name is asked for, or the element has it as its Name or Id.
        ''' </summary>
        Private Shared Function IsNamed(element As XElement, name As String) As Boolean
            Return String.IsNullOrEmpty(name) OrElse element.@Name = name OrElse element.@Id = name
        End Function

        Private Class ModeDescriptor
            Implements IApplicationModeDescriptor

            Public Sub New(element As XElement)
                Me.Element = element
            End Sub

            Public ReadOnly Property Element As XElement
        End Class

#End Region

#Region "Documents and templates"

        ''' <summary>
        ''' Opens the document given, else gives the CAD session's active document.
        ''' </summary>
        Private Function OpenDocument(document As FileInfo) As CadDocument
            If document Is Nothing Then
                If _session.ActiveDocument Is Nothing Then Throw New UserFriendlyException("No active document.")
                Return _session.ActiveDocument
            End If
            If Not _options.UseFileSystem Then Throw New UserFriendlyException("Documents can't be opened from the file system.")
            Return Open(document.FullName)
        End Function

        ''' <summary>
        ''' Gives the open document at path, else opens it and queues its closing.
        ''' </summary>
        Private Function Open(path As String) As CadDocument
            Dim document = _session.Documents.FirstOrDefault(Function(d) String.Equals(d.Path, path, StringComparison.OrdinalIgnoreCase))
            If document Is Nothing Then
                If Not File.Exists(path) Then Throw New UserFriendlyException(String.Format("Document '{0}' not found.", path))
                document = _session.Open(path)
                _pendingTasks.Add(Sub() _session.Close(document))
            End If
            Return document
        End Function

        ''' <summary>
        ''' The document and every document it references, recursively, once each.
        ''' </summary>
        Private Function DocumentTree(token As CancellationToken, root As CadDocument) As List(Of CadDocument)
            Dim documents As New List(Of CadDocument) From {root}
            Dim index = 0
            Do While index < documents.Count
                token.ThrowIfCancellationRequested()
                For Each reference In documents(index).References
                    If Not documents.Any(Function(d) String.Equals(d.Path, reference, StringComparison.OrdinalIgnoreCase)) Then
                        documents.Add(Open(reference))
                    End If
                Next
                index += 1
            Loop
            Return documents
        End Function

        ''' <summary>
        ''' The target directory given, else the document's folder.
        ''' </summary>
        Private Shared Function TargetPath(targetDirectory As DirectoryInfo, document As CadDocument) As String
            Dim target = If(targetDirectory Is Nothing, Path.GetDirectoryName(document.Path), targetDirectory.FullName)
            Directory.CreateDirectory(target)
            Return target
        End Function

        ''' <summary>
        ''' Replaces each {X} with the argument X, else the document's property X, else the document's
        ''' FileName (without extension) or Path. An unknown name fails the operation.
        ''' </summary>
        Private Shared Function Resolve(template As String, document As CadDocument, Optional arguments As IDictionary(Of String, Object) = Nothing) As String
            Return Regex.Replace(template, "\{([^{}]+)\}",
                Function(m)
                    Dim name = m.Groups(1).Value
                    If arguments IsNot Nothing AndAlso arguments.ContainsKey(name) Then Return CStr(arguments(name))
                    If document Is Nothing Then Throw New UserFriendlyException(String.Format("Argument '{0}' is missing.", name))
                    Dim value = document.GetProperty(name)
                    If value Is Nothing AndAlso name = "FileName" Then value = Path.GetFileNameWithoutExtension(document.Path)
                    If value Is Nothing AndAlso name = "Path" Then value = document.Path
                    If value Is Nothing Then Throw New UserFriendlyException(String.Format("'{0}' has no property '{1}'.", document.Name, name))
                    Return value
                End Function)
        End Function

        ''' <summary>
        ''' Runs an operation: a user's mistake becomes an Error feed and False, a cancellation a
        ''' Warning feed and False.
        ''' </summary>
        Private Function Operate(name As String, operation As Func(Of Boolean)) As Boolean
            Try
                Return operation.Invoke()
            Catch ex As UserFriendlyException
                Report(TraceLevel.Error, ex.Message)
            Catch ex As OperationCanceledException
                Report(TraceLevel.Warning, name & " cancelled.")
            End Try
            Return False
        End Function

#End Region

#Region "Operations"

        ''' <summary>
        ''' Logs in to the vault and, when asked, gets the document's latest version first. A failure
        ''' throws a UserFriendlyException, so the operation does not run.
        ''' </summary>
        Public Sub PrepareVaultOperation(token As CancellationToken, vaultName As String, userName As String, password As String, document As FileInfo, getLatestVersion As Boolean)
            If Not _vault.Login(vaultName, userName, password) Then
                Throw New UserFriendlyException(String.Format("Can't log in to vault '{0}' as '{1}'.", vaultName, userName))
            End If
            Report(TraceLevel.Info, String.Format("Logged in to vault '{0}'.", vaultName))

            If getLatestVersion AndAlso document IsNot Nothing Then
                If Not _vault.GetLatestVersion(document.FullName) Then
                    Throw New UserFriendlyException(String.Format("Vault '{0}' has no '{1}'.", vaultName, document.Name))
                End If
                Report(TraceLevel.Info, String.Format("Got the latest version of '{0}'.", document.Name))
            End If
        End Sub

        ''' <summary>
        ''' Copies the document and every document it references into the target directory, each named
        ''' by the copy profile's FileName template, the copied parents pointing at the copied children.
        ''' </summary>
        Public Function Copy(token As CancellationToken, modeName As String, profileName As String, document As FileInfo, targetDirectory As DirectoryInfo) As Boolean
            Return Operate("Copy",
                Function()
                    Dim copyProfile = FindItem("CopyProfile", modeName, profileName)
                    Dim root = OpenDocument(document)
                    Dim target = TargetPath(targetDirectory, root)
                    Dim documents = DocumentTree(token, root)
                    Dim names = documents.ToDictionary(Function(d) d.Path, Function(d) Resolve(copyProfile.@FileName, d) & Path.GetExtension(d.Path), StringComparer.OrdinalIgnoreCase)

                    For Each copied In documents
                        token.ThrowIfCancellationRequested()
                        For Each reference In copied.References
                            copied.ReplaceReference(reference, names(reference))
                        Next
                        Dim source = copied.Path
                        copied.SaveAs(Path.Combine(target, names(source)))
                        Report(TraceLevel.Info, String.Format("Copied '{0}' to '{1}'.", source, copied.Path))
                    Next
                    Return True
                End Function)
        End Function

        ''' <summary>
        ''' Prints the document with an export profile that names a Printer, else exports it to
        ''' target/FileName.Format.
        ''' </summary>
        Public Function Export(token As CancellationToken, modeName As String, profileName As String, document As FileInfo, targetDirectory As DirectoryInfo) As Boolean
            Return Operate("Export",
                Function()
                    Dim exportProfile = FindItem("ExportProfile", modeName, profileName)
                    Dim exported = OpenDocument(document)
                    token.ThrowIfCancellationRequested()

                    If exportProfile.@Printer IsNot Nothing Then
                        Dim spooled = exported.Print(exportProfile.@Printer)
                        Report(TraceLevel.Info, String.Format("Printed '{0}' to '{1}'.", exported.Name, spooled))
                    Else
                        Dim fileName = Path.Combine(TargetPath(targetDirectory, exported), Resolve(exportProfile.@FileName, exported) & "." & exportProfile.@Format)
                        exported.Export(fileName)
                        Report(TraceLevel.Info, String.Format("Exported '{0}' to '{1}'.", exported.Name, fileName))
                    End If
                    Return True
                End Function)
        End Function

        ''' <summary>
        ''' Writes the table's columns as a header row, then a row for the document and one for each
        ''' document it references, cells joined by the export's Separator. Runs off the calling thread.
        ''' </summary>
        Public Function ExportTable(token As CancellationToken, modeName As String, tableName As String, exportName As String, resultFileName As String, document As FileInfo, targetDirectory As DirectoryInfo) As Task(Of ExportResult)
            Return Task.Run(
                Function()
                    Try
                        Dim tableExport = FindItem("Export", modeName, exportName, tableName)
                        Dim columns = tableExport.Parent.@Columns.Split(";"c)
                        Dim separator = tableExport.@Separator
                        Dim root = OpenDocument(document)

                        Dim rows As New List(Of String) From {String.Join(separator, columns)}
                        For Each row In DocumentTree(token, root)
                            rows.Add(String.Join(separator, columns.Select(Function(c) If(row.GetProperty(c), ""))))
                        Next

                        Dim fileName = Path.Combine(TargetPath(targetDirectory, root), If(resultFileName, Resolve(tableExport.@FileName, root)))
                        File.WriteAllLines(fileName, rows)
                        Report(TraceLevel.Info, String.Format("Exported table '{0}' to '{1}'.", tableExport.Parent.@Name, fileName))
                        Return New ExportResult With {.Result = True}
                    Catch ex As Exception When TypeOf ex Is UserFriendlyException OrElse TypeOf ex Is OperationCanceledException
                        Return New ExportResult With {.Result = False, .Exception = ex}
                    End Try
                End Function)
        End Function

        ''' <summary>
        ''' Runs the action's command with its arguments resolved on the document, in the document's
        ''' folder, relaying its output. Success is exit code 0.
        ''' </summary>
        Public Function RunCustomAction(token As CancellationToken, modeName As String, actionName As String, document As FileInfo) As Boolean
            Return Operate("Custom action",
                Function()
                    Dim action = FindItem("CustomAction", modeName, actionName)
                    Dim target = OpenDocument(document)
                    Dim startInfo As New ProcessStartInfo(action.@Command, Resolve(If(action.@Arguments, ""), target)) With {
                        .WorkingDirectory = Path.GetDirectoryName(target.Path),
                        .UseShellExecute = False,
                        .RedirectStandardOutput = True
                        }

                    Using process = System.Diagnostics.Process.Start(startInfo)
                        Dim line = process.StandardOutput.ReadLine()
                        Do Until line Is Nothing
                            Report(TraceLevel.Info, line)
                            line = process.StandardOutput.ReadLine()
                        Loop
                        process.WaitForExit()

                        If process.ExitCode <> 0 Then
                            Report(TraceLevel.Error, String.Format("Custom action '{0}' ended with exit code {1}.", action.@Name, process.ExitCode))
                            Return False
                        End If
                    End Using
                    Return True
                End Function)
        End Function

        ''' <summary>
        ''' Runs a Command Line Activity: the workflow's Document template, resolved from the arguments,
        ''' names the document (none: the active document); each Set gives a property its value; the
        ''' document is saved.
        ''' </summary>
        Public Function RunWorkflow(token As CancellationToken, workflowName As String, arguments As Dictionary(Of String, Object)) As Boolean
            Return Operate("Workflow",
                Function()
                    Dim workflow = FindItem("Workflow", Nothing, workflowName)
                    Dim documentTemplate = workflow.@Document
                    Dim target = OpenDocument(If(documentTemplate Is Nothing, Nothing, New FileInfo(Resolve(documentTemplate, Nothing, arguments))))

                    For Each assignment In workflow.Elements("Set")
                        token.ThrowIfCancellationRequested()
                        target.SetProperty(assignment.@Property, Resolve(assignment.@Value, target, arguments))
                    Next
                    target.Save()
                    Report(TraceLevel.Info, String.Format("Workflow '{0}' ran on '{1}'.", workflow.@Name, target.Name))
                    Return True
                End Function)
        End Function

        ''' <summary>
        ''' Each list whose Synchronization equals the mode takes the non-blank lines of its DataSource
        ''' (relative to the profile's folder) as its items; the profile is saved. A list set to None is
        ''' never synchronized.
        ''' </summary>
        Public Function SyncrhonizeLists(token As CancellationToken, mode As ListSynchronizationMode) As Boolean
            Return Operate("List synchronization",
                Function()
                    If _profile Is Nothing Then Throw New UserFriendlyException("No profile is active.")
                    If mode = ListSynchronizationMode.None Then Return True

                    For Each list In _profile.Descendants("List").Where(Function(l) l.@Synchronization = mode.ToString())
                        token.ThrowIfCancellationRequested()
                        Dim dataSource = Path.Combine(Path.GetDirectoryName(_profilePath), list.@DataSource)
                        If Not File.Exists(dataSource) Then Throw New UserFriendlyException(String.Format("Data source '{0}' of list '{1}' not found.", dataSource, list.@Name))

                        Dim items = File.ReadAllLines(dataSource).Where(Function(l) Not String.IsNullOrWhiteSpace(l)).Select(Function(l) <Item><%= l.Trim() %></Item>).ToList()
                        list.Elements("Item").Remove()
                        list.Add(items)
                        Report(TraceLevel.Info, String.Format("List '{0}' synchronized: {1} items.", list.@Name, items.Count))
                    Next
                    _profile.Save(_profilePath)
                    Return True
                End Function)
        End Function

#End Region

    End Class

End Namespace

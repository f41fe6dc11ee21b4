' Runs the application from the console. Run builds a System.CommandLine tree of subcommands,
' parses the arguments and invokes the chosen subcommand's action. Most actions call the
' profile-level RunApplication. It sets the trace level, the log and the service options, then
' starts a task that runs the token-level RunApplication while the calling thread polls for
' Escape. That inner method creates the Application, subscribes to its feed, brings host and
' application services up, runs the command callback, and tears everything down in reverse order.
' The session commands only touch SessionRegistry. The shared _exitCode, written by actions,
' callbacks and OnError, becomes Run's result.
Imports System.CommandLine
Imports System.Globalization
Imports System.IO
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports SolbeLia.CustomWorks.ViewModel
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Interfaces.Security
Imports SolbeLia.Library
Imports SolbeLia.Library.Application

''' <summary>
''' Acts as the host the Application calls back into, for services, host type and close. It is also
''' the observer that prints and logs feed entries coming from the application or from a sequencer.
''' </summary>
Public Class CommandLineApplication
    Implements IApplicationHost
    Implements IObserver(Of IFeed)

#Region "Private Fields"

    ''' <summary>
    ''' Created anew at the start of each run in the token-level RunApplication; Nothing before the
    ''' first run, and it stays assigned after a run ends.
    ''' </summary>
    Private _application As Application

    ''' <summary>
    ''' The <see cref="MessagePump"/> for this <see cref="CommandLineApplication"/>.
    ''' </summary>
    Private WithEvents _messagePump As MessagePump

    ''' <summary>
    ''' Key that StartApplicationSequencer looks up; it is rewritten there to the matching
    ''' descriptor's own spelling.
    ''' </summary>
    Private _modeKey As String
    ''' <summary>
    ''' Upper bound for which feed entries are printed and logged; replaced by the requested level
    ''' at the start of each command run.
    ''' </summary>
    Private _traceLevel As TraceLevel = TraceLevel.Info
    ''' <summary>
    ''' Built by the profile-level RunApplication before the application thread starts, and read by
    ''' InitializeServices when it creates Services.
    ''' </summary>
    Private _serviceOptions As ServiceOptions
    ''' <summary>
    ''' Starts True, so StartApplicationSequencer lists the required parameters and throws instead
    ''' of starting a sequencer while it stays True.
    ''' </summary>
    Private _showHelp As Boolean = True
    ''' <summary>
    ''' Nothing unless a log file name was given. Feed entries and handled exceptions are appended
    ''' under its Log root, and Run saves it in its Finally block.
    ''' </summary>
    Private _log As XDocument
    Private _logFileName As String
    Private _arguments() As String
    ''' <summary>
    ''' Subscription to the filtered application feed; disposed and set to Nothing at the end of
    ''' each run.
    ''' </summary>
    Private _applicationSubscription As IDisposable
    ''' <summary>
    ''' Written from the application thread by callbacks and OnError, and from the calling thread by
    ''' actions such as CreateSession and Copy. Run returns its value after Invoke.
    ''' </summary>
    Private _exitCode As ExitCode
    ''' <summary>
    ''' Host-side factories and services; created in InitializeServices and handed out through
    ''' GetService.
    ''' </summary>
    Private _modeFactory As ModeFactory
    Private _sequencerFactory As ApplicationSequencerFactory
    Private _services As Services

#End Region

#Region "Public Events"

    Public Event Closing As EventHandler Implements IApplication.Closing

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets the <see cref="Profile.Application"/> running in this <see cref="CommandLineApplication"/>.
    ''' </summary>
    Public ReadOnly Property Application As Application
        Get
            Return Me._application
        End Get
    End Property

    ''' <summary>
    ''' Gets the <see cref="MessagePump"/> for this <see cref="CommandLineApplication"/>.
    ''' </summary>
    Public ReadOnly Property MessagePump As MessagePump
        Get
            Return _messagePump
        End Get
    End Property

#End Region

#Region "Private Methods"

#Region "RunApplication"

    ''' <summary>
    ''' Runs the <see cref="Profile.Application"/> and invokes the callback on it.
    ''' </summary>
    ''' <param name="token">The <see cref="CancellationToken"/>.</param>
    Private Sub RunApplication(token As System.Threading.CancellationToken,
                               callback As Action(Of System.Threading.CancellationToken, Application))

        ' These progress lines appear only at exactly Verbose; the culture lines in the
        ' profile-level overload use >= for the same level.
        If _traceLevel = TraceLevel.Verbose Then
            Console.WriteLine("Initializing application...")
        End If

        ' The application receives this host, so its calls to GetService, HostType and the other
        ' IApplicationHost members land on this object.
        _application = New Application(Me)

        ' Drops Off-level entries and anything more detailed than the chosen level. With Info,
        ' Error, Warning and Info entries pass and Verbose ones are filtered out. The lambda reads
        ' _traceLevel for each entry rather than once.
        Dim feed = _application _
            .Where(Function(f) f.Level > TraceLevel.Off And f.Level <= _traceLevel)

        ' Each entry that passes goes to OnNext, which prints it and adds it to the log when one
        ' is kept.
        _applicationSubscription = feed.Subscribe(AddressOf OnNext)

        ' Host services come up before the application's own, and they are terminated after the
        ' application's below, in mirror order.
        InitializeServices()

        _application.InitializeServices()

        _application.InitializeApplication()

        ' An exception from the callback or from the pending tasks goes to OnError, which prints
        ' it, logs it and sets Error. Termination below still runs afterwards.
        Try
            callback.Invoke(token, _application)
            ' Tasks the callback queued on the application are drained before termination starts.
            _application.RunPendingTasks()
        Catch ex As Exception
            OnError(ex)
        End Try

        If _traceLevel = TraceLevel.Verbose Then
            Console.WriteLine("Terminating application...")
        End If

        ' Teardown runs in reverse of setup: application first, then application services, then
        ' host services.
        _application.TerminateApplication()

        _application.TerminateServices()

        TerminateServices()

        ' Disposed only after termination, so feed entries raised while terminating are still
        ' printed and logged.
        _applicationSubscription.Dispose()
        _applicationSubscription = Nothing

    End Sub

#End Region

#Region "PurgeSession"

    ''' <summary>
    ''' Removes a session's registry entry and its directory. An empty id falls back to the
    ''' registry's current session; if none is set either, it prints a message and returns with the
    ''' exit code left at Error. Any exception is printed and also ends as Error.
    ''' </summary>
    Private Sub PurgeSession(sessionId As String)

        _exitCode = ExitCode.Error

        Try

            Dim registry As SessionRegistry = New SessionRegistry()

            If String.IsNullOrEmpty(sessionId) Then
                sessionId = registry.CurrentSession

                If String.IsNullOrEmpty(sessionId) Then
                    Console.WriteLine("No active session to purge.")

                    Return
                End If
            End If

            ' The path is read before the entry is removed, and the directory is later deleted
            ' from this saved value.
            Dim sessionPath As String = registry.GetSessionPath(sessionId)

            registry.DeleteSession(sessionId)

            ' The current session is cleared only when it is the session purged.
            If sessionId = registry.CurrentSession Then
                registry.CurrentSession = String.Empty
                registry.CurrentSessionPath = String.Empty
            End If

            ' Deleted recursively with all contents; a directory that is already gone is skipped,
            ' so the registry entry alone is still purged.
            If System.IO.Directory.Exists(sessionPath) Then
                System.IO.Directory.Delete(sessionPath, True)
            End If

            Console.WriteLine("Purged session: {0}", sessionId)

            _exitCode = ExitCode.Success

        Catch ex As Exception
            Console.WriteLine("Failed to purge session: {0}", ex.Message)
            _exitCode = ExitCode.Error
        End Try

    End Sub

#End Region

#Region "CreateSession"

    ''' <summary>
    ''' Makes a new session directory named after a fresh GUID under the target directory, registers
    ''' it and makes it current. Copy and Export can then use it as their target. Example: target
    ''' C:\out gives C:\out\ followed by the GUID in its default 8-4-4-4-12 hyphenated form.
    ''' </summary>
    Private Sub CreateSession(targetDirectory As DirectoryInfo)

        _exitCode = ExitCode.Error

        Try

            Dim registry As SessionRegistry = New SessionRegistry()
            Dim sessionId As Guid = Guid.NewGuid()
            Dim sessionName As String = sessionId.ToString()
            Dim sessionPath As String = System.IO.Path.Combine(targetDirectory.FullName, sessionName)

            ' CreateDirectory also creates any missing parents of the target directory. It comes
            ' before the registry, so a directory that can't be created leaves no session behind.
            If Not System.IO.Directory.Exists(sessionPath) Then
                System.IO.Directory.CreateDirectory(sessionPath)
            End If

            ' The registry entry is written only once the directory exists, under the same GUID
            ' string used for the folder name.
            registry.CreateSession(sessionName, sessionPath)
            ' The session's exit code stays Error until a run completes and records its own.
            registry.CurrentSessionExitCode = ExitCode.Error

            ' Setting both current-session fields makes this the session that
            ' --use-current-session and PurgeSession without an id pick up.
            registry.CurrentSession = sessionName
            registry.CurrentSessionPath = sessionPath

            Console.WriteLine("Created session: {0}", sessionName)
            Console.WriteLine("Session path: {0}", sessionPath)

            _exitCode = ExitCode.Success

        Catch ex As Exception
            Console.WriteLine("Failed to create session: {0}", ex.Message)
            _exitCode = ExitCode.Error
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Prepares one command run and blocks until it ends. It applies the trace level, log and
    ''' service options and checks the profile path. It wraps the callback so a requested profile is
    ''' active only for its duration, then runs the application on a separate task while this thread
    ''' watches for Escape.
    ''' </summary>
    Private Sub RunApplication(profilePath As FileInfo,
                               requestedTraceLevel As TraceLevel,
                               logFileName As String,
                               waitForExit As Boolean,
                               useCadSession As Boolean,
                               callback As Action(Of System.Threading.CancellationToken, Application))


        ' Replaces the level from any earlier run; both feed filters read this field.
        _traceLevel = requestedTraceLevel

        ' An empty or absent name leaves _log as it was, and OnNext and OnError append to the log
        ' only while _log is set.
        If Not String.IsNullOrEmpty(logFileName) Then
            _logFileName = logFileName
            _log = New XDocument(New XElement("Log"))
        End If

        ' UseCadSession comes from the caller, and UseFileSystem is True on every run.
        _serviceOptions = New ServiceOptions() With {.UseCadSession = useCadSession, .UseFileSystem = True}

        ' Shown only at Verbose; these lines report the current culture and the decimal separator
        ' it uses for numbers.
        If _traceLevel >= TraceLevel.Verbose Then
            Console.WriteLine("Current Culture: {0}", CultureInfo.CurrentCulture.Name)
            Console.WriteLine("Decimal Separator: {0}", CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        End If

        ' A Nothing path means no profile switch. Only a path that was given but does not exist
        ' stops the run, with Error and before any application or task is created.
        If profilePath IsNot Nothing AndAlso Not profilePath.Exists Then
            Console.WriteLine(String.Format("Profile '{0}' not found.", profilePath.FullName))
            _exitCode = ExitCode.Error

            Return
        End If

        ' Wraps the command callback. The active profile name is captured first, then the
        ' requested profile is activated when one is given. The Finally block returns to home
        ' mode, drains pending tasks and reactivates the captured profile, even when the callback
        ' throws or returns early.
        Dim callbackAction = Sub(t As System.Threading.CancellationToken, app As Application)
                                 ' Me.Application is already set here, because this lambda runs
                                 ' only from the token-level RunApplication after the Application
                                 ' has been created.
                                 Dim activeProfile As String = Me.Application.ApplicationSettings.ActiveProfile

                                 Try
                                     If profilePath IsNot Nothing AndAlso profilePath.Exists Then
                                         Console.WriteLine("Activating profile " & profilePath.Name)
                                         app.ActivateProfile(profilePath.FullName, False, False)
                                     End If

                                     callback.Invoke(t, app)
                                 Finally
                                     ' Going back to home mode and draining tasks before
                                     ' reactivation leaves the application as it was before the
                                     ' requested profile.
                                     app.ActivateHomeMode()
                                     app.RunPendingTasks()

                                     ' With no previously active profile name, nothing is
                                     ' reactivated.
                                     If Not String.IsNullOrEmpty(activeProfile) Then
                                         app.ActivateProfile(activeProfile, False, False)
                                     End If
                                 End Try
                             End Sub

        ' Its token is handed to the callback; Escape below cancels it, and a command that honours
        ' the token can stop early.
        Dim cancellationSource As New System.Threading.CancellationTokenSource()

        ' Created unstarted so the body can name its thread before the application is built; all
        ' application work runs on this task, not on the calling thread.
        Dim applicationTask As New System.Threading.Tasks.Task(
            Sub()
                System.Threading.Thread.CurrentThread.Name = "Application thread"
                RunApplication(cancellationSource.Token, callbackAction)
            End Sub)

        applicationTask.Start()

        Dim inputError As Boolean = False

        ' Wakes every 250 ms until the task finishes. Example: a run that takes one second passes
        ' through the loop body about four times.
        Do Until applicationTask.Wait(250)

            If Not inputError Then

                Try
                    ' Console.KeyAvailable throws InvalidOperationException when console input is
                    ' redirected. The flag then stops all polling, and the loop only waits for the
                    ' task.
                    If Console.KeyAvailable Then
                        ' Other keys are read without echo and discarded. Escape cancels and then
                        ' blocks until the task ends, so the next loop check finishes at once.
                        If Console.ReadKey(True).Key = ConsoleKey.Escape Then
                            cancellationSource.Cancel()
                            Console.WriteLine("Cancelling...")
                            applicationTask.Wait()
                        End If
                    End If
                Catch ex As InvalidOperationException
                    inputError = True
                End Try

            End If

        Loop

        ' Printed after the task has finished, so it shows what the callback and OnError left in
        ' _exitCode.
        Console.WriteLine("Exit code = '{0}'", _exitCode)

        ' The pause comes after the exit code line, so the result stays visible in a console
        ' window that closes on exit.
        If waitForExit Then
            Console.WriteLine("Finished, press any key to exit.")
            Console.ReadKey(True)
        End If

    End Sub

#End Region

#Region "Public Methods"

#Region "Run"

    ''' <summary>
    ''' Executes Command Line actions defined in a properties mode.
    ''' </summary>
    ''' <param name="arguments">Application command line arguments</param>
    Public Function Run(arguments As String()) As ExitCode

        ' Kept on the instance and read only when the parser runs at the end of the Try block.
        _arguments = arguments

        Console.WriteLine("CustomWorks 6 Command Line Utility")
        Console.WriteLine(String.Format("(c) {0} GarneRia Software Oy Ltd.", Date.Now.Year))

        Dim result As ExitCode = ExitCode.Success

        Try

            ' Options added to the root are read by the subcommand actions below through
            ' parsed.GetValue.
            Dim root = New RootCommand("") With {
                .Description = "CustomWorks 6 Command Line Utility"
                }

            'root
            Dim tracelevelOption As New [Option](Of TraceLevel)("--trace-level", {"-trace", "-t"}) With {
                .HelpName = "Trace Level",
                .Description = "Level of trace verbosity (Off, Error, Warning, Info, Verbose)",
                .DefaultValueFactory = Function(a) TraceLevel.Info
                }

            root.Options.Add(tracelevelOption)

            ' No default, so an absent value is Nothing, which RunApplication treats as keeping
            ' the current profile.
            Dim profilePathOption As New [Option](Of FileInfo)("--profile-path", {"-profile", "-p"}) With {
                .HelpName = "CustomWorks Profile",
                .Description = "Path to CustomWorks profile. Leave empty to use current profile."
                }

            root.Options.Add(profilePathOption)

            ' Absent leaves no log document, so nothing is saved at the end.
            Dim logFileNameOption As New [Option](Of String)("--log-file-name", {"-log", "-l"}) With {
                .HelpName = "Log File Name",
                .Description = "Name or full path to log file."
                }

            root.Options.Add(logFileNameOption)

            ' When set, the process waits for a key after printing the exit code.
            Dim waitForExitOption As New [Option](Of Boolean)("--wait-for-exit", {"-wait", "-w"}) With {
                .HelpName = "Wait For Exit",
                .Description = "Wait for user input before exiting."
                }

            root.Options.Add(waitForExitOption)

            ' The vault options are read only in the ExportTable, Copy, Export and CustomAction
            ' callbacks, and only when the vault name is not blank.
            Dim vaultNameOption As New [Option](Of String)("--vault-name", {"-vn"}) With {
                .HelpName = "SOLIDWORKS PDM Vault Name",
                .Description = "Name of SOLIDWORKS PDM Vault to use."
                }

            vaultNameOption.Aliases.Add("-vn")
            root.Options.Add(vaultNameOption)

            Dim vaultUserNameOption As New [Option](Of String)("--vault-user-name", {"-vun"}) With {
                .HelpName = "SOLIDWORKS PDM Vault User Name",
                .Description = "User name for SOLIDWORKS PDM vault."
                }

            root.Options.Add(vaultUserNameOption)

            Dim vaultPasswordOption As New [Option](Of String)("--vault-password", {"-vp"}) With {
                .HelpName = "SOLIDWORKS PDM Vault Password",
                .Description = "Password for SOLIDWORKS PDM vault."
                }

            root.Options.Add(vaultPasswordOption)

            Dim vaultGetLatestVersionOption As New [Option](Of Boolean)("--vault-get-latest-version", {"-vgl"}) With {
                .HelpName = "SOLIDWORKS PDM Get Latest Version",
                .Description = "Get latest version from SOLIDWORKS PDM vault."
                }

            root.Options.Add(vaultGetLatestVersionOption)

            ' SynchronizeLists passes True in its own call and does not read this option.
            Dim useCadSessionOption As New [Option](Of Boolean)("--use-cad-session", {"-ucs"}) With {
                .HelpName = "Use CAD Session",
                .Description = "Use existing CAD session if available."
                }

            root.Options.Add(useCadSessionOption)

            'command SynchronizeLists
            Using Disposable.Empty
                ' Each command is built inside an empty Using block that only gives it its own
                ' scope. Names such as modeNameOption and targetDirectoryOption can therefore be
                ' declared again for the next command.
                Dim synchronizeListsCommand As New Command("SynchronizeLists") With {
                    .Description = "Synchronizes lists in the active profile, reading data from data sources."
                    }

                synchronizeListsCommand.Aliases.Add("syncrhonizelists")
                synchronizeListsCommand.Aliases.Add("sync")

                root.Subcommands.Add(synchronizeListsCommand)

                ' Absent means Automatic.
                Dim synchronizationModeOption As New [Option](Of ListSynchronizationMode)("--synchronization-mode", {"-mode", "-m"}) With {
                    .HelpName = "Synchronization Mode",
                    .Description = "List synchronization mode (None, Automatic, Manual)",
                    .DefaultValueFactory = Function(a) ListSynchronizationMode.Automatic
                    }

                'Rather, the function the CustomWorkds application will execute
                synchronizeListsCommand.Options.Add(synchronizationModeOption)
                synchronizeListsCommand.SetAction(
                    Sub(parsed)

                        ' Read on the calling thread and captured by the callback below, which
                        ' runs later on the application thread.
                        Dim synchronizationMode As ListSynchronizationMode = parsed.GetValue(synchronizationModeOption)

                        ' True fixes the CAD session flag for this command instead of reading
                        ' --use-cad-session.
                        RunApplication(parsed.GetValue(profilePathOption),
                                       parsed.GetValue(tracelevelOption),
                                       parsed.GetValue(logFileNameOption),
                                       parsed.GetValue(waitForExitOption),
                                       True,
                                       Sub(t, app)
                                           ' Nothing here assigns _exitCode, so an error reaches
                                           ' the result only through OnError.
                                           app.SyncrhonizeLists(t, synchronizationMode)
                                       End Sub)

                    End Sub)

            End Using

            'command RunWorkflow
            Using Disposable.Empty
                Dim runWorkflowCommand As New Command("RunWorkflow") With {
                    .Description = "Runs a Command Line Activity defined in a Properties mode."
                    }

                root.Subcommands.Add(runWorkflowCommand)
                runWorkflowCommand.Aliases.Add("runworkflow")
                runWorkflowCommand.Aliases.Add("run")

                ' Required: without it parsing fails and no action runs.
                Dim workflowNameOption As New [Option](Of String)("--workflow-name", {"-workflow", "-name", "-n"}) With {
                    .HelpName = "Workflow Name or Id",
                    .Description = "Name of the workflow to run.",
                    .Required = True
                    }

                ' Parsed below into key/value pairs: pairs are separated by a double bar, and a
                ' single bar separates key from value.
                Dim workflowArgumentsOption As [Option](Of String) = New [Option](Of String)("--workflow-arguments", {"-args", "-a"}) With {
                    .HelpName = "Workflow Arguments",
                    .Description = "Arguments for the workflow in the format key1|value1||key2|value2.",
                    .AllowMultipleArgumentsPerToken = True,
                    .Required = False
                    }

                'Rather, the function the CustomWorkds application will execute
                runWorkflowCommand.Options.Add(workflowNameOption)
                runWorkflowCommand.Options.Add(workflowArgumentsOption)
                runWorkflowCommand.SetAction(
                    Sub(parsed)

                        Dim argumentText As String = parsed.GetValue(workflowArgumentsOption)
                        Dim parameters As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                        If Not String.IsNullOrEmpty(argumentText) Then
                            ' Example: 'a|1||b| 2 ||a|3' splits into 'a|1', 'b| 2 ' and 'a|3'.
                            ' Each piece is split on the single bar and trimmed, giving a=3 and
                            ' b=2, because a later duplicate key overwrites the earlier value.
                            Dim args As String() = argumentText.Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries)

                            For Each arg As String In args
                                ' Pieces that do not split into exactly two non-empty parts, such
                                ' as 'a' or 'a|b|c', are skipped without a message. So are keys or
                                ' values that are blank after trimming.
                                Dim parts As String() = arg.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                                If parts.Length = 2 Then
                                    Dim key As String = parts(0).Trim()
                                    Dim value As String = parts(1).Trim()
                                    If Not String.IsNullOrWhiteSpace(key) And Not String.IsNullOrWhiteSpace(value) Then
                                        If Not parameters.ContainsKey(key) Then
                                            ' Values stay strings; nothing here converts them to
                                            ' other types.
                                            parameters.Add(key, value)
                                        Else
                                            parameters(key) = value
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        Dim workflowName As String = parsed.GetValue(workflowNameOption)

                        RunApplication(parsed.GetValue(profilePathOption),
                                       parsed.GetValue(tracelevelOption),
                                       parsed.GetValue(logFileNameOption),
                                       parsed.GetValue(waitForExitOption),
                                       parsed.GetValue(useCadSessionOption),
                                       Sub(t, app)
                                           ' False from RunWorkflow sets Error; True leaves
                                           ' _exitCode at whatever value it already held.
                                           If Not app.RunWorkflow(t, workflowName, parameters) Then
                                               _exitCode = ExitCode.Error
                                           End If
                                       End Sub)

                    End Sub)

            End Using

            ' Command: ExportTable
            Using Disposable.Empty
                Dim ExportTableCommand = New Command("ExportTable") With {
                    .Description = "Exports a Table View defined in a Properties mode."
                    }

                root.Subcommands.Add(ExportTableCommand)
                ExportTableCommand.Aliases.Add("export-table")

                ' Not required; an absent value reaches ExportTable as Nothing.
                Dim tableNameOption As New [Option](Of String)("--table-name", {"-table", "-tn"}) With {
                    .HelpName = "Table Name",
                    .Description = "Name Of the table To export."
                    }
                ExportTableCommand.Options.Add(tableNameOption)

                Dim documentToOpenOption As New [Option](Of FileInfo)("--document-to-export", {"-document", "-doc", "-d"}) With {
                    .HelpName = "Document To Export",
                    .Description = "Document to export. If not defined, active document is exported."
                    }
                ExportTableCommand.Options.Add(documentToOpenOption)

                Dim targetDirectoryOption As New [Option](Of DirectoryInfo)("--target-directory", {"-target", "-td"}) With {
                    .HelpName = "Target Directory",
                    .Description = "Target directory into which the export file will be written."
                    }
                ExportTableCommand.Options.Add(targetDirectoryOption)

                Dim ExportNameOption As New [Option](Of String)("--export-name", {"-export", "-en"}) With {
                    .HelpName = "Export Name",
                    .Description = "Name Or Id Of the export To use. Optional If export is defined Using id."
                    }
                ExportTableCommand.Options.Add(ExportNameOption)

                Dim ModeNameOption As New [Option](Of String)("--mode-name", {"-mode", "-m"}) With {
                    .HelpName = "Mode Name",
                    .Description = "Name Or Id Of the export mode To use. Optional if export Is defined Using id."
                    }
                ExportTableCommand.Options.Add(ModeNameOption)

                Dim resultFileNameOption As New [Option](Of String)("--result-file-name", {"-result", "-rn"}) With {
                    .HelpName = "Result File Name",
                    .Description = "File name For the result. If Not defined, file name file name Is defined by export settings In profile."
                    }
                ExportTableCommand.Options.Add(resultFileNameOption)

                'Rather, the function the CustomWorks application will execute
                ExportTableCommand.SetAction(
                    Sub(parsed)

                        ' Starts at Error, so every path that does not reach the success branch
                        ' below, including a thrown exception, ends as Error.
                        _exitCode = ExitCode.Error

                        RunApplication(parsed.GetValue(profilePathOption),
                                parsed.GetValue(tracelevelOption),
                                parsed.GetValue(logFileNameOption),
                                parsed.GetValue(waitForExitOption),
                                parsed.GetValue(useCadSessionOption),
                                Sub(t, app)
                                    ' Vault preparation runs only when a vault name is given, and
                                    ' it finishes before the export starts.
                                    If Not (String.IsNullOrWhiteSpace(parsed.GetValue(vaultNameOption))) Then
                                        app.PrepareVaultOperation(t, parsed.GetValue(vaultNameOption), parsed.GetValue(vaultUserNameOption), parsed.GetValue(vaultPasswordOption), parsed.GetValue(documentToOpenOption), parsed.GetValue(vaultGetLatestVersionOption))
                                    End If

                                    ' Every option value is passed as parsed, with Nothing for the
                                    ' options left out.
                                    Dim ExportTableTask As Threading.Tasks.Task(Of ExportResult) = app.ExportTable(t, parsed.GetValue(ModeNameOption), parsed.GetValue(tableNameOption), parsed.GetValue(ExportNameOption), parsed.GetValue(resultFileNameOption), parsed.GetValue(documentToOpenOption), parsed.GetValue(targetDirectoryOption))

                                    ' Waits in 150 ms slices and calls ApplicationBase.DoEvents
                                    ' between them instead of blocking in a single Wait.
                                    Do Until ExportTableTask.Wait(150)
                                        ApplicationBase.DoEvents()
                                    Loop

                                    ' Reading Result on a faulted task throws AggregateException,
                                    ' which reaches OnError through the token-level
                                    ' RunApplication's Catch. A False result without an exception
                                    ' leaves Error set and prints nothing.
                                    If Not ExportTableTask.Result.Result Then
                                        _exitCode = ExitCode.Error
                                        If ExportTableTask.Result.Exception IsNot Nothing Then
                                            Console.WriteLine("An exception Of type '" + ExportTableTask.Result.Exception.GetType().Name + "' occured")
                                            Console.WriteLine(ExportTableTask.Result.Exception.Message)
                                            ' Leaves only this callback; the wrapper's Finally
                                            ' still restores home mode and the previous profile.
                                            Return

                                        End If

                                    Else
                                        _exitCode = ExitCode.Success

                                    End If
                                End Sub)

                    End Sub)

            End Using

            'Command: Copy to folder
            Using Disposable.Empty
                Dim copyCommand = New Command("Copy") With {
                    .Description = "Copies document using a specified Copy Mode and Copy Profile."
                    }

                copyCommand.Aliases.Add("copy")
                root.Subcommands.Add(copyCommand)

                Dim documentToCopyOption As New [Option](Of FileInfo)("--document-to-copy", {"-document", "-doc", "-d"}) With {
                    .HelpName = "Document To Copy",
                    .Description = "Document to copy. If not defined, active document is copied."
                    }
                copyCommand.Options.Add(documentToCopyOption)

                Dim targetDirectoryOption As New [Option](Of DirectoryInfo)("--target-directory", {"-target", "-td"}) With {
                    .HelpName = "Target Directory",
                    .Description = "Target directory."
                    }
                copyCommand.Options.Add(targetDirectoryOption)

                Dim modeNameOption As New [Option](Of String)("--mode-name", {"-mode", "-m"}) With {
                    .HelpName = "Mode Name",
                    .Description = "Name or Id of the copy mode to use. Optional if copy profile is defined using Id."
                    }
                copyCommand.Options.Add(modeNameOption)

                Dim profileNameOption As New [Option](Of String)("--profile-name", {"-profile", "-p"}) With {
                    .HelpName = "Profile Name",
                    .Description = "Name or Id of the copy profile to use."
                    }
                copyCommand.Options.Add(profileNameOption)

                ' Absent means False; when True, the current session path replaces
                ' --target-directory.
                Dim useCurrentSessionOption As New [Option](Of Boolean)("--use-current-session", {"-ucs"}) With {
                    .HelpName = "Use Current Session Directory as Target Directory",
                    .Description = "Use current session directory as target directory. If set, --target-directory is ignored.",
                    .DefaultValueFactory = Function(a) False
                    }
                copyCommand.Options.Add(useCurrentSessionOption)

                copyCommand.SetAction(
                    Sub(parsed)

                        Dim targetDirectory As DirectoryInfo = parsed.GetValue(targetDirectoryOption)

                        ' The session lookup happens here, before the application starts. A
                        ' missing session ends the action with Error, without a run and without
                        ' the exit code line.
                        If parsed.GetValue(useCurrentSessionOption) Then
                            Dim registry As SessionRegistry = New SessionRegistry()

                            If String.IsNullOrEmpty(registry.CurrentSession) Then
                                Console.WriteLine("No active session found, cannot use session directory as target directory.")
                                _exitCode = ExitCode.Error

                                Return
                            End If

                            Dim sessionPath As String = registry.CurrentSessionPath
                            targetDirectory = New DirectoryInfo(sessionPath)

                            Console.WriteLine("Using session directory as target directory:")
                            Console.WriteLine(sessionPath)
                        End If

                        RunApplication(parsed.GetValue(profilePathOption),
                                        parsed.GetValue(tracelevelOption),
                                        parsed.GetValue(logFileNameOption),
                                        parsed.GetValue(waitForExitOption),
                                        parsed.GetValue(useCadSessionOption),
                                        Sub(t, app)

                                            If Not (String.IsNullOrWhiteSpace(parsed.GetValue(vaultNameOption))) Then
                                                app.PrepareVaultOperation(t, parsed.GetValue(vaultNameOption), parsed.GetValue(vaultUserNameOption), parsed.GetValue(vaultPasswordOption), parsed.GetValue(documentToCopyOption), parsed.GetValue(vaultGetLatestVersionOption))
                                            End If

                                            ' False from Copy sets Error; otherwise _exitCode
                                            ' keeps its earlier value.
                                            If Not app.Copy(t, parsed.GetValue(modeNameOption), parsed.GetValue(profileNameOption), parsed.GetValue(documentToCopyOption), targetDirectory) Then
                                                _exitCode = ExitCode.Error
                                            End If
                                        End Sub)

                    End Sub)

            End Using

            'Command: ExportDocument or PrintDocument
            'The actual action to be done with the print function is defined in the export profile
            Using Disposable.Empty
                Dim exportAndPrintCommand = New Command("Export") With {
                    .Description = "Exports or Prints document using a specified Export Mode and Export Profile."
                    }

                exportAndPrintCommand.Aliases.Add("export")
                exportAndPrintCommand.Aliases.Add("print")
                root.Subcommands.Add(exportAndPrintCommand)

                Dim documentToExportOption As New [Option](Of FileInfo)("--document-to-export", {"-document", "-doc", "-d"}) With {
                    .HelpName = "Document To Export",
                    .Description = "Document to export. If not defined, active document is exported."
                    }
                exportAndPrintCommand.Options.Add(documentToExportOption)

                ' This command takes only the long name and -td for the target directory.
                Dim targetDirectoryOption As New [Option](Of DirectoryInfo)("--target-directory", {"-td"}) With {
                    .HelpName = "Target Directory",
                    .Description = "Target directory."
                    }
                exportAndPrintCommand.Options.Add(targetDirectoryOption)

                Dim modeNameOption As New [Option](Of String)("--mode-name", {"-mode", "-m"}) With {
                    .HelpName = "Mode Name",
                    .Description = "Name or Id of the print mode to use. Optional if export profile is defined using Id."
                    }
                exportAndPrintCommand.Options.Add(modeNameOption)

                Dim profileNameOption As New [Option](Of String)("--profile-name", {"-profile", "-p"}) With {
                    .HelpName = "Profile Name",
                    .Description = "Name or Id of the export profile to use."
                    }
                exportAndPrintCommand.Options.Add(profileNameOption)

                Dim useCurrentSessionOption As New [Option](Of Boolean)("--use-current-session", {"-ucs"}) With {
                    .HelpName = "Use Session Directory as Target Directory",
                    .Description = "Use current session directory as target directory. If set, --target-directory is ignored.",
                    .DefaultValueFactory = Function(a) False
                    }
                exportAndPrintCommand.Options.Add(useCurrentSessionOption)

                exportAndPrintCommand.SetAction(
                    Sub(parsed)

                        ' Both values are captured now, but the session lookup happens inside the
                        ' callback on the application thread.
                        Dim targetDirectory As DirectoryInfo = parsed.GetValue(targetDirectoryOption)
                        Dim useCurrentSession As Boolean = parsed.GetValue(useCurrentSessionOption)

                        RunApplication(parsed.GetValue(profilePathOption),
                                       parsed.GetValue(tracelevelOption),
                                       parsed.GetValue(logFileNameOption),
                                       parsed.GetValue(waitForExitOption),
                                       parsed.GetValue(useCadSessionOption),
                                       Sub(t, app)
                                           ' Unlike Copy, this check runs after the application
                                           ' has started. Return leaves the callback, and the
                                           ' wrapper still restores home mode and the previous
                                           ' profile.
                                           If useCurrentSession Then
                                               Dim registry As SessionRegistry = New SessionRegistry()

                                               If String.IsNullOrEmpty(registry.CurrentSession) Then
                                                   Console.WriteLine("No active session found, cannot use session directory as target directory.")
                                                   _exitCode = ExitCode.Error

                                                   Return
                                               End If

                                               Dim sessionPath As String = registry.CurrentSessionPath
                                               ' Replaces the captured target directory for the
                                               ' rest of this callback.
                                               targetDirectory = New DirectoryInfo(sessionPath)

                                               Console.WriteLine("Using session directory as target directory:")
                                               Console.WriteLine(sessionPath)
                                           End If

                                           If Not (String.IsNullOrWhiteSpace(parsed.GetValue(vaultNameOption))) Then
                                               app.PrepareVaultOperation(t, parsed.GetValue(vaultNameOption), parsed.GetValue(vaultUserNameOption), parsed.GetValue(vaultPasswordOption), parsed.GetValue(documentToExportOption), parsed.GetValue(vaultGetLatestVersionOption))
                                           End If

                                           ' False from Export sets Error; otherwise _exitCode
                                           ' keeps its earlier value.
                                           If Not app.Export(t, parsed.GetValue(modeNameOption), parsed.GetValue(profileNameOption), parsed.GetValue(documentToExportOption), targetDirectory) Then
                                               _exitCode = ExitCode.Error
                                           End If
                                       End Sub)

                    End Sub)

            End Using

            ' Command: CustomAction
            Using Disposable.Empty
                Dim customActionCommand = New Command("CustomAction") With {
                    .Description = "Runs a Custom Action defined in a mode."
                    }

                customActionCommand.Aliases.Add("action")
                root.Subcommands.Add(customActionCommand)

                Dim documentToOpenOption As New [Option](Of FileInfo)("--document-to-open", {"-document", "-doc", "-d"}) With {
                    .HelpName = "Document To Open",
                    .Description = "Document to open. If not defined, active document is used."
                    }
                customActionCommand.Options.Add(documentToOpenOption)

                Dim modeNameOption As New [Option](Of String)("--mode-name", {"-mode", "-m"}) With {
                    .HelpName = "Mode Name",
                    .Description = "Name or Id of the mode in which the custom action will be run. Optional."
                    }
                customActionCommand.Options.Add(modeNameOption)

                ' Required: without it parsing fails and no action runs.
                Dim customActionOption As New [Option](Of String)("--custom-action", {"-action", "-a"}) With {
                    .HelpName = "Custom Action",
                    .Description = "Name or Id of the custom action to run.",
                    .Required = True
                    }
                customActionCommand.Options.Add(customActionOption)

                'Rather, the function the CustomWorkds application will execute
                customActionCommand.SetAction(
                    Sub(parsed)

                        RunApplication(parsed.GetValue(profilePathOption),
                                       parsed.GetValue(tracelevelOption),
                                       parsed.GetValue(logFileNameOption),
                                       parsed.GetValue(waitForExitOption),
                                       parsed.GetValue(useCadSessionOption),
                                       Sub(t, app)
                                           If Not (String.IsNullOrWhiteSpace(parsed.GetValue(vaultNameOption))) Then
                                               app.PrepareVaultOperation(t, parsed.GetValue(vaultNameOption), parsed.GetValue(vaultUserNameOption), parsed.GetValue(vaultPasswordOption), parsed.GetValue(documentToOpenOption), parsed.GetValue(vaultGetLatestVersionOption))
                                           End If

                                           ' False from RunCustomAction sets Error; otherwise
                                           ' _exitCode keeps its earlier value.
                                           If Not app.RunCustomAction(t, parsed.GetValue(modeNameOption), parsed.GetValue(customActionOption), parsed.GetValue(documentToOpenOption)) Then
                                               _exitCode = ExitCode.Error
                                           End If
                                       End Sub)

                    End Sub)

            End Using

            'Session Registry commands

            'CreateSession
            Using Disposable.Empty
                ' Works on the registry and file system only; it never starts the application.
                Dim createSessionRegistryCommand As New Command("CreateSession") With {
                    .Description = "Creates a new session directory for the results of the next execution of the command line application."
                    }

                root.Subcommands.Add(createSessionRegistryCommand)

                ' Required: CreateSession builds the new folder directly under this directory.
                Dim targetDirectoryOption As New [Option](Of DirectoryInfo)("--target-directory", {"-td"}) With {
                    .HelpName = "Target Directory",
                    .Description = "Target directory into which the session directory will be created.",
                    .Required = True
                    }

                createSessionRegistryCommand.Options.Add(targetDirectoryOption)

                'Rather, the function the CustomWorkds application will execute
                createSessionRegistryCommand.SetAction(
                    Sub(parsed)
                        Dim targetDirectory As DirectoryInfo = parsed.GetValue(targetDirectoryOption)
                        CreateSession(targetDirectory)
                    End Sub)

            End Using

            'PurgeSession
            Using Disposable.Empty
                Dim purgeSessionRegistryCommand As New Command("PurgeSession") With {
                    .Description = "Purges an existing session directory and all its contents."
                    }

                root.Subcommands.Add(purgeSessionRegistryCommand)

                ' Optional; when left out, PurgeSession falls back to the current session.
                Dim sessionIdOption As New [Option](Of String)("--session-id", {"-sid"}) With {
                    .HelpName = "Session Id",
                    .Description = "Id of the session to purge."
                    }

                purgeSessionRegistryCommand.Options.Add(sessionIdOption)

                'Rather, the function the CustomWorkds application will execute
                purgeSessionRegistryCommand.SetAction(
                    Sub(parsed)
                        Dim sessionId As String = parsed.GetValue(sessionIdOption)
                        PurgeSession(sessionId)
                    End Sub)

            End Using

            ' Parse only matches tokens to commands and options; no action runs until Invoke.
            Dim actions = root.Parse(_arguments)
            ' A parse error, such as a missing required option, runs no action: Invoke then gives
            ' back nonzero.
            If actions.Invoke() <> 0 Then
                _exitCode = ExitCode.Error
            End If

            ' When nothing in the run assigned _exitCode, as in a SynchronizeLists run without
            ' errors, the result is whatever value the field already held.
            result = _exitCode

        Catch ex As UserFriendlyException
            ' A UserFriendlyException reaching here prints only its message and returns Warning
            ' rather than Error.
            Console.WriteLine(ex.Message)
            result = ExitCode.Warning
        Catch ex As Exception

            ' Other exceptions print their full text and stack trace, and they are appended to the
            ' log when one is kept.
            Dim messageBuilder As System.Text.StringBuilder = New System.Text.StringBuilder()
            messageBuilder.AppendLine("Unhandled exception occured while trying to run CustomWorks:")
            messageBuilder.AppendLine(ex.ToString())
            messageBuilder.AppendLine("Stack trace:")
            messageBuilder.AppendLine(ex.StackTrace)

            ' _log exists only if a command run was given a log file name before the exception.
            If _log IsNot Nothing Then
                _log.Root.Add(CreateExceptionElement(ex))
            End If

            Console.WriteLine(messageBuilder)

            result = ExitCode.Error
        Finally
            ' Saving in Finally writes the log after success and after either kind of exception. A
            ' failed save turns the result into Error, even after success.
            If _log IsNot Nothing Then
                Try
                    _log.Save(_logFileName)
                Catch ex As Exception
                    Dim messageBuilder As System.Text.StringBuilder = New System.Text.StringBuilder()
                    messageBuilder.AppendLine("Failed to save log file:")
                    messageBuilder.AppendLine(ex.Message)
                    Console.WriteLine(messageBuilder)
                    result = ExitCode.Error
                End Try
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Converts an exception into an xml element and returns it.
    ''' </summary>
    ''' <param name="ex">The exception to convert.</param>
    ''' <returns>Returns an <see cref="XElement"/> that contains info about the exception.</returns>
    Private Function CreateExceptionElement(ex As Exception) As XElement

        ' The element is named after the exception type and holds Message, optional Source and
        ' StackTrace. The inner exception is nested as a child built the same way, so a chain of
        ' three exceptions gives three nested levels.
        Dim result As New XElement(ex.GetType().Name)
        result.Add(New XElement("Message", ex.Message))
        ' An empty or Nothing source adds no Source element.
        If Not String.IsNullOrEmpty(ex.Source) Then
            result.Add(New XElement("Source", ex.Source))
        End If
        result.Add(New XElement("StackTrace", ex.StackTrace))
        If ex.InnerException IsNot Nothing Then
            ' Only InnerException is followed, so for an AggregateException only its first inner
            ' exception is recorded.
            result.Add(CreateExceptionElement(ex.InnerException))
        End If

        Return result

    End Function

#End Region

#End Region

#Region "IApplicationHost"

    ''' <summary>
    ''' Called by the token-level RunApplication before the application initializes its own
    ''' services. _serviceOptions must already be set, which the profile-level RunApplication does
    ''' before starting the task.
    ''' </summary>
    Private Sub InitializeServices() Implements IApplicationHost.InitializeServices

        Dim ignore As Type = GetType(IPresenter)

        ' Both factories receive the running Application, so they are built again for each run.
        _modeFactory = New CallingAssemblyModeFactory(_application)
        _modeFactory.Initialize("CommandLineApplication")

        _sequencerFactory = New ApplicationSequencerFactory(_application)
        _sequencerFactory.Initialize()

        ' Services is built from the per-run options, for example with a CAD session only when the
        ' command asked for one.
        _services = New Services(_application, _serviceOptions)

    End Sub

    ''' <summary>
    ''' Called after the application's services are terminated. The mode factory and Services are
    ''' released here, while the sequencer factory stays assigned.
    ''' </summary>
    Private Sub TerminateServices() Implements IApplicationHost.TerminateServices

        _modeFactory = Nothing

        _services.Dispose()
        _services = Nothing

    End Sub

    Public ReadOnly Property HostType As ApplicationHostType Implements IApplicationHost.HostType
        Get
            Return ApplicationHostType.Console
        End Get
    End Property

    ''' <summary>
    ''' Close has no work in a console host; the process ends when Run returns.
    ''' </summary>
    Private Sub CloseApp() Implements IApplicationHost.Close
        ' Nothing to do here...
    End Sub

#End Region

#Region "Application sequencers"

    ''' <summary>
    ''' State for the sequencer path: the running sequencer, its feed subscription and a message
    ''' pump subscription, all Nothing until set.
    ''' </summary>
    Private _sequencer As IApplicationSequencer = Nothing
    Private _sequencerSubscription As IDisposable = Nothing
    Private _messagePumpSubscription As IDisposable = Nothing

    ''' <summary>
    ''' Looks up the sequencer named by _modeKey case-insensitively, creates it, and initializes it
    ''' with an empty parameter dictionary. It then subscribes this object to its feed and starts
    ''' it. Each failure prints usage or the parameter list and throws UserFriendlyException.
    ''' </summary>
    Public Sub StartApplicationSequencer()

        Dim found As Boolean = False
        If String.IsNullOrEmpty(_modeKey) Then
            Me.OutputGeneralInstructions()
            Throw New UserFriendlyException("Mode key was Not specified.")
        End If

        Dim sequencer As IApplicationSequencer

        For Each descriptor As IApplicationSequencerDescriptor In _sequencerFactory.GetAvailableSequencers
            ' Example: a key 'export' matches a descriptor key 'Export', and _modeKey becomes
            ' 'Export', so CreateSequencer gets the exact spelling.
            If descriptor.Key.Equals(_modeKey, StringComparison.InvariantCultureIgnoreCase) Then
                _modeKey = descriptor.Key
                found = True

                Exit For

            End If

        Next

        If Not found Then

            Me.OutputGeneralInstructions()
            Throw New UserFriendlyException(String.Format("Application sequencer with key {0} Not found.", _modeKey))
        End If

        sequencer = _sequencerFactory.CreateSequencer(_modeKey)

        ' While _showHelp is True, the method stops here after listing the parameters, throwing a
        ' UserFriendlyException with an empty message.
        If _showHelp Then
            OutputRequiredParameters(sequencer.GetRequiredParameters)
            Throw New UserFriendlyException(String.Empty)
        End If

        Try
            ' Passed in empty; its comparer makes lookups of parameter names ignore case.
            Dim parameters As New Dictionary(Of String, Object)( _
                                                                StringComparer.CurrentCultureIgnoreCase)
            sequencer.Initialize(parameters)
        Catch ex As UserFriendlyException
            ' A UserFriendlyException is printed and rethrown unchanged. Missing or mistyped
            ' parameters are printed together with the parameter list and wrapped in a
            ' UserFriendlyException.
            Console.WriteLine(ex.Message)
            Throw
        Catch ex As MandatoryParameterMissingException
            Console.WriteLine(ex.Message)
            OutputRequiredParameters(sequencer.GetRequiredParameters)
            Throw New UserFriendlyException(ex.Message, ex)
        Catch ex As InvalidParameterTypeException
            Console.WriteLine(ex.Message)
            OutputRequiredParameters(sequencer.GetRequiredParameters)
            Throw New UserFriendlyException(ex.Message, ex)
        End Try

        _sequencer = sequencer

        ' Unlike the application feed filter, this one also keeps Off-level entries, since Off is
        ' below every chosen level.
        Dim sequencerFeed As IObservable(Of IFeed) = _sequencer _
            .Where(Function(f) f.Level <= _traceLevel)

        ' Subscribing this object routes entries to OnNext, failures to OnError and the end of the
        ' feed to OnCompleted.
        _sequencerSubscription = sequencerFeed.Subscribe(Me)

        Console.WriteLine("Press Esc to abort...")
        _sequencer.Start()

    End Sub

    Private Sub OutputGeneralInstructions()
        Console.WriteLine()
        Console.WriteLine("Usage:")
        ' GetFileName strips the directory part of the whole formatted string. Example:
        ' C:\tools\app.exe [General parameters] [Mode-specific parameters] prints as app.exe
        ' [General parameters] [Mode-specific parameters].
        Console.WriteLine(System.IO.Path.GetFileName(String.Format("{0} [General parameters] [Mode-specific parameters]",
                                                                    Me.GetType.Assembly.Location)))
        Console.WriteLine()
        Console.WriteLine("General parameters:")

        Console.WriteLine("Available modes:")

        ' Prints one line for each sequencer key the factory offers.
        Dim descriptors As IApplicationSequencerDescriptor() = _sequencerFactory.GetAvailableSequencers()

        For Each lDescriptor As IApplicationSequencerDescriptor In descriptors
            Console.WriteLine(lDescriptor.Key)
        Next

        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' Prints mandatory parameters first, then optional ones, each as '-Name (TypeName)' followed
    ''' by its description and example. A group with no parameters prints no heading. Example: a
    ''' mandatory String parameter named Path prints '-Path (String)'.
    ''' </summary>
    Private Sub OutputRequiredParameters(params As ApplicationSequencerParameterInfo())

        Dim mandatoryParameters = params.Where(Function(p) p.Mandatory)
        Dim optionalParameters = params.Where(Function(p) Not p.Mandatory)

        If mandatoryParameters.Count > 0 Then
            Console.WriteLine()
            Console.WriteLine("Mandatory parameters:")

            For Each parameter In mandatoryParameters
                Console.WriteLine(String.Format("-{0} ({1})", parameter.Name, parameter.ParameterType.Name))
                Console.WriteLine(parameter.Description)
                Console.WriteLine(String.Format("Example: {0}", parameter.Example))
                Console.WriteLine()
            Next

        End If

        If optionalParameters.Count > 0 Then
            Console.WriteLine()
            Console.WriteLine("Optional parameters:")

            For Each parameter In optionalParameters
                Console.WriteLine(String.Format("-{0} ({1})", parameter.Name, parameter.ParameterType.Name))
                Console.WriteLine(parameter.Description)
                Console.WriteLine(String.Format("Example: {0}", parameter.Example))
                Console.WriteLine()
            Next

        End If

    End Sub

    Private Sub CancelApplicationSequencer()

        ' Does nothing when no sequencer is running.
        If _sequencer IsNot Nothing Then
            _sequencer.Cancel()
        End If

    End Sub

    Private Sub MessagePumpCompleted()

        _messagePumpSubscription.Dispose()

    End Sub

#End Region 'Application sequencers

#Region "IObserver(Of IFeed)"

    ''' <summary>
    ''' Called when the sequencer feed completes. The subscription is disposed before the sequencer
    ''' itself, then the message pump is shut down when one exists.
    ''' </summary>
    Public Sub OnCompleted() Implements IObserver(Of IFeed).OnCompleted

        If Not _sequencer Is Nothing Then
            Console.WriteLine(String.Format("{0}: completed.", Me._sequencer.GetType.Name))
            Me._sequencerSubscription.Dispose()
            Me._sequencer.Dispose()
            Me._sequencer = Nothing
        End If

        If Not _messagePump Is Nothing Then
            _messagePump.ShutDown()
        End If

    End Sub

    ''' <summary>
    ''' Also called directly by the token-level RunApplication for callback failures, so it handles
    ''' both sequencer errors and command errors.
    ''' </summary>
    Public Sub OnError(ex As Exception) Implements IObserver(Of IFeed).OnError

        ' Exact type match: a subclass of UserFriendlyException goes to the other branches. An
        ' inner SecurityException, or a subclass of it, shows only the inner message; anything
        ' else prints the full ToString plus the stack trace.
        If ex.GetType() Is GetType(UserFriendlyException) Then
            Console.WriteLine(ex.Message)
        ElseIf ex.InnerException IsNot Nothing AndAlso GetType(SecurityException).IsAssignableFrom(ex.InnerException.GetType()) Then
            Console.WriteLine(ex.InnerException.Message)
        Else
            Console.WriteLine(ex.ToString() & vbCrLf & ex.StackTrace)
        End If

        ' Set for every error, so a failure anywhere in a run ends the command as Error.
        _exitCode = ExitCode.Error

        If _log IsNot Nothing Then
            _log.Root.Add(CreateExceptionElement(ex))
        End If

        ' Teardown is guarded by null checks, so on the command path, where no sequencer or pump
        ' exists, it does nothing.
        If _sequencer IsNot Nothing Then
            Me._sequencer.Dispose()
            Me._sequencer = Nothing
        End If

        If _sequencerSubscription IsNot Nothing Then
            Me._sequencerSubscription.Dispose()
            Me._sequencerSubscription = Nothing
        End If

        If Not _messagePump Is Nothing Then
            _messagePump.ShutDown()
        End If

    End Sub

    ''' <summary>
    ''' Receives entries from both the application feed and the sequencer feed, after their level
    ''' filters.
    ''' </summary>
    Public Sub OnNext(value As IFeed) Implements IObserver(Of IFeed).OnNext

        Console.WriteLine(value.Message)

        If _log IsNot Nothing Then
            ' The entry's own XML form goes under the log root in arrival order.
            _log.Root.Add(value.ToXml())
        End If

    End Sub

#End Region

#Region "HWnd"

    Public ReadOnly Property HWnd As Integer Implements IApplicationHost.HWnd
        Get
            ' Nothing for an Integer is 0; a console host has no window handle to give.
            Return Nothing
        End Get
    End Property

#End Region

    Public Function GetService(Of T As Class)() As T Implements IApplicationHost.GetService
        ' The two factories are checked first, and the first whose type is assignable to T is
        ' returned. Only then does the lookup fall back to Services. Example: asking for an
        ' interface the mode factory implements returns _modeFactory.
        For Each lService In New Object() {_modeFactory, _sequencerFactory}

            If GetType(T).IsAssignableFrom(lService.GetType()) Then
                Return lService
            End If

        Next

        Return _services.GetService(Of T)()

    End Function

    Public Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean Implements IApplicationHost.CanActivateMode
        ' This host allows every mode.
        Return True
    End Function

End Class

' Console entry point that creates a session registry preset to Error, starts the usage proxy,
' runs the command-line application, stores and prints its exit code, then terminates the proxy.
Imports SolbeLia.CustomWorks.Profile
Imports SolbeLia.CustomWorks.Services
Imports SolbeLia.CustomWorks.Settings

Public Enum ExitCode
    Success = 0
    [Error] = -1
    Warning = -2
End Enum

Module EntryPoint

    <STAThread>
    Public Function Main(arguments As String()) As Integer
        Dim registry As SessionRegistry
        Try
            registry = New SessionRegistry
            ' Until a run finishes, the session stays recorded as Error.
            registry.CurrentSessionExitCode = ExitCode.Error
        Catch ex As System.Exception
            Console.WriteLine("Failed to initialize settings: " & ex.Message)
            Return ExitCode.Error
        End Try

        Try
            ' The application name is the last dotted segment of the assembly name, e.g.
            ' "A.B.Tool" gives "Tool".
            Usage.Application.InitializeUsageProxy(
                GetType(EntryPoint).Assembly.GetName.Name.Split("."c).Last,
                My.Application.Info.Version,
                Nothing,
                Nothing)
        Catch ex As System.Exception
            Return ExitCode.Error
        End Try

        Try
            Using New UsageProxy.CustomWorks6.CommandLineApplication(My.Application.Info.Version.ToString)
                Dim cadLine As New CommandLineApplication
                Dim runResult As ExitCode = cadLine.Run(arguments)

                If registry IsNot Nothing Then
                    registry.CurrentSessionExitCode = runResult
                End If
                Console.WriteLine("Exit code = " & CType(runResult, Integer))
                ' The enum value becomes Main's Integer, so Success gives 0, Error -1 and Warning
                ' -2.
                Return runResult
            End Using
        Finally
            ' This runs even when Run throws, so the proxy started above is shut down before the
            ' exception leaves Main.
            Usage.Application.TerminateUsageProxy()
        End Try
    End Function

End Module

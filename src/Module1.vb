Imports SolbeLia.CustomWorks.Application

Module Module1

    Function Main(ByVal arguments() As String) As Integer
        Dim name = GetType(Module1).Assembly.GetName.Name
        ' An assembly named "A.B.Tool" reports as "Tool".
        InitializeUsageProxy(name.Split("."c).Last, My.Application.Info.Version, Nothing, Nothing)
        Try
            Using New UsageProxy.CustomWorks6.CommandLineApplication(My.Application.Info.Version.ToString)
                Return New CommandLineApplication().Run(arguments)
            End Using
        Finally
            ' Runs even when Run throws, after the Using has disposed the usage proxy.
            TerminateUsageProxy()
        End Try
    End Function

End Module

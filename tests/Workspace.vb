<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A temporary folder with a profile, an assembly-like document with two references, a vault and
''' a printer spool, and a way to run the command line on it as a user does.
''' </summary>
Public Class Workspace
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "cw-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "docs", "sub"))
        Directory.CreateDirectory(Path.Combine(Root, "vaults", "Main"))
        Write("profile.xml",
            <Profile>
                <Mode Id="M1" Name="Copy">
                    <CopyProfile Id="C1" Name="Numbered" FileName="{PartNumber}"/>
                </Mode>
                <Mode Id="M2" Name="Export">
                    <ExportProfile Id="E1" Name="Pdf" Format="pdf" FileName="{PartNumber}-{Revision}"/>
                    <ExportProfile Id="E2" Name="Plot" Printer="Plotter"/>
                </Mode>
                <Mode Id="M3" Name="Properties">
                    <CopyProfile Id="C2" Name="Numbered" FileName="{FileName}-copy"/>
                    <Table Id="T1" Name="Parts" Columns="PartNumber;Description">
                        <Export Id="X1" Name="Csv" Separator=";" FileName="{PartNumber}-parts.csv"/>
                    </Table>
                    <Workflow Id="W1" Name="Release" Document="{Document}">
                        <Set Property="Revision" Value="{Revision}"/>
                    </Workflow>
                    <CustomAction Id="A1" Name="Show" Command="cat" Arguments="{FileName}.asm"/>
                </Mode>
                <List Name="Materials" DataSource="materials.txt" Synchronization="Automatic"><Item>Old</Item></List>
                <List Name="Finishes" DataSource="finishes.txt" Synchronization="None"><Item>Old</Item></List>
            </Profile>)
        Write("docs/frame.asm",
            <Document><Property Name="PartNumber">A-100</Property><Property Name="Description">Frame</Property><Property Name="Revision">A</Property><Reference>bolt.part</Reference><Reference>sub/plate.part</Reference></Document>)
        Write("docs/bolt.part", <Document><Property Name="PartNumber">P-200</Property><Property Name="Description">Bolt</Property></Document>)
        Write("docs/sub/plate.part", <Document><Property Name="PartNumber">P-300</Property><Reference>../bolt.part</Reference></Document>)
        Environment.SetEnvironmentVariable("PDM_VAULTS", Item("vaults"))
        Environment.SetEnvironmentVariable("PRINTER_SPOOL", Item("spool"))
        Environment.SetEnvironmentVariable("CAD_ACTIVE_DOCUMENT", Nothing)
    End Sub

    Public Function Item(relativePath As String) As String
        Return Path.Combine(Root, relativePath)
    End Function

    Public Sub Write(relativePath As String, content As XElement)
        content.Save(Item(relativePath))
    End Sub

    ''' <summary>
    ''' Runs the command line with the workspace's profile and gives the exit code and what it printed.
    ''' </summary>
    Public Function Run(ParamArray arguments As String()) As (Code As ExitCode, Output As String)
        Dim output As New StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(output)
        Try
            Dim allArguments = {"--profile-path", Item("profile.xml")}.Concat(arguments).ToArray()
            Dim code = Task.Factory.StartNew(Function() New CommandLineApplication().Run(allArguments), Threading.CancellationToken.None, TaskCreationOptions.None, New ThreadPerTaskScheduler).Result
            Return (code, output.ToString())
        Finally
            System.Console.SetOut(console)
        End Try
    End Function

    ''' <summary>
    ''' Runs each task on a thread of its own. The host names the thread of its application task, and
    ''' a thread's name can be set only once: the tests run the host many times in one process.
    ''' </summary>
    Private Class ThreadPerTaskScheduler
        Inherits TaskScheduler

        Protected Overrides Sub QueueTask(task As Task)
            Dim thread As New Threading.Thread(Sub() TryExecuteTask(task))
            thread.Start()
        End Sub

        Protected Overrides Function TryExecuteTaskInline(task As Task, taskWasPreviouslyQueued As Boolean) As Boolean
            Return False
        End Function

        Protected Overrides Function GetScheduledTasks() As IEnumerable(Of Task)
            Return Enumerable.Empty(Of Task)()
        End Function
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

End Class

''' <summary>
''' Checks the table export, workflow, custom action and list synchronization commands defined in
''' the workspace's Properties mode and profile lists. Each command goes through Workspace.Run,
''' which prepends the workspace profile. Results are read back from the files written or from the
''' captured output.
''' </summary>
Public Class PropertiesTests

    <Fact>
    Public Sub ExportTableWritesAHeaderAndARowForEachDocument()
        Using w As New Workspace
            ' Table Parts has columns PartNumber;Description, and export Csv uses ';' and
            ' {PartNumber}-parts.csv. frame.asm and its two references give one row each, and
            ' plate's missing Description leaves an empty last field.
            Assert.Equal(ExitCode.Success, w.Run("ExportTable", "-d", w.Item("docs/frame.asm"), "-td", w.Item("out"), "-tn", "Parts", "-en", "Csv").Code)
            Assert.Equal({"PartNumber;Description", "A-100;Frame", "P-200;Bolt", "P-300;"}, File.ReadAllLines(w.Item("out/A-100-parts.csv")))

            ' X1 is found by Id with no table name. With no -td, the -rn name is written beside
            ' the document. bolt.part has no references, so the file holds only the header and one
            ' row.
            Assert.Equal(ExitCode.Success, w.Run("ExportTable", "-d", w.Item("docs/bolt.part"), "-en", "X1", "-rn", "bolt.csv").Code)
            Assert.Equal(2, File.ReadAllLines(w.Item("docs/bolt.csv")).Length)

            ' Table Other doesn't exist, and the message names the export that wasn't found.
            Dim unknown = w.Run("ExportTable", "-d", w.Item("docs/frame.asm"), "-tn", "Other", "-en", "Csv")
            Assert.Equal(ExitCode.Error, unknown.Code)
            Assert.Contains("Export 'Csv' not found.", unknown.Output)
        End Using
    End Sub

    <Fact>
    Public Sub RunWorkflowSetsThePropertiesFromTheArgumentsAndSaves()
        Using w As New Workspace
            ' Arguments are name|value pairs separated by ||. Here Document is bolt.part and
            ' Revision is B, which fill the workflow's {Document} and {Revision}.
            Assert.Equal(ExitCode.Success, w.Run("RunWorkflow", "--workflow-name", "Release", "--workflow-arguments", "Document|" & w.Item("docs/bolt.part") & "||Revision|B").Code)
            Assert.Equal("B", XElement.Load(w.Item("docs/bolt.part")).Elements("Property").Single(Function(p) p.@Name = "Revision").Value)

            ' W1 needs a Document argument to find the file to change.
            Dim noArgument = w.Run("RunWorkflow", "-n", "W1")
            Assert.Equal(ExitCode.Error, noArgument.Code)
            Assert.Contains("Argument 'Document' is missing.", noArgument.Output)
            ' With only Document given, the missing Revision is reported against the document.
            Assert.Contains("'plate.part' has no property 'Revision'.", w.Run("run", "-n", "W1", "-a", "Document|" & w.Item("docs/sub/plate.part")).Output)
            Assert.Contains("Workflow 'Nope' not found.", w.Run("run", "-n", "Nope").Output)
        End Using
    End Sub

    <Fact>
    Public Sub CustomActionRunsInTheDocumentsFolderAndRelaysItsOutput()
        Using w As New Workspace
            ' Show runs cat with {FileName}.asm in frame.asm's folder, so it prints frame.asm
            ' itself, and that output is passed through.
            Dim shown = w.Run("CustomAction", "--custom-action", "Show", "--document-to-open", w.Item("docs/frame.asm"))
            Assert.Equal(ExitCode.Success, shown.Code)
            Assert.Contains("<Reference>sub/plate.part</Reference>", shown.Output)

            ' For bolt.part the command looks for bolt.asm, which doesn't exist, and the failing
            ' command ends the run in Error.
            Assert.Equal(ExitCode.Error, w.Run("action", "-a", "A1", "-d", w.Item("docs/bolt.part")).Code)
        End Using
    End Sub

    <Fact>
    Public Sub SynchronizeListsTakesTheDataSourceLinesOfTheListsInThatMode()
        Using w As New Workspace
            ' The blank line is dropped and the surrounding spaces are trimmed, leaving Steel and
            ' Brass.
            File.WriteAllLines(w.Item("materials.txt"), {"Steel", "", " Brass "})
            File.WriteAllLines(w.Item("finishes.txt"), {"Paint"})

            ' With no mode given, only Materials, which is marked Automatic, is checked here.
            Assert.Equal(ExitCode.Success, w.Run("SynchronizeLists").Code)
            Dim lists = XElement.Load(w.Item("profile.xml")).Elements("List")
            Assert.Equal({"Steel", "Brass"}, lists.First().Elements("Item").Select(Function(i) i.Value))

            ' After a run with mode None, Finishes still holds only its Old item rather than Paint
            ' from finishes.txt.
            w.Run("SynchronizeLists", "--synchronization-mode", "None")
            Assert.Equal({"Old"}, XElement.Load(w.Item("profile.xml")).Elements("List").Last().Elements("Item").Select(Function(i) i.Value))

            ' Without its data source file the Materials list can't be synchronized, and the
            ' message names both the path and the list.
            File.Delete(w.Item("materials.txt"))
            Assert.Contains("Data source '" & w.Item("materials.txt") & "' of list 'Materials' not found.", w.Run("sync").Output)
        End Using
    End Sub

End Class

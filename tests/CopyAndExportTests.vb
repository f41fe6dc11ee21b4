''' <summary>
''' Runs the copy, export and print commands against the workspace's profile and documents, then
''' checks the files they write and the messages they print. Each test builds a fresh Workspace. Its
''' profile maps names such as Numbered and Pdf to file-name templates, which are filled from
''' document properties. Commands take long or short option names, and a profile can be given by its
''' name or its Id. Failures are read from the returned exit code and the captured output.
''' </summary>
Public Class CopyAndExportTests

    <Fact>
    Public Sub CopyNamesEveryDocumentByTheTemplateAndPointsParentsAtTheCopies()
        Using w As New Workspace
            ' Numbered in mode Copy names files by {PartNumber}. So frame.asm (A-100) and its
            ' references bolt.part (P-200) and sub/plate.part (P-300) become A-100.asm, P-200.part
            ' and P-300.part in one flat folder.
            Dim result = w.Run("Copy", "--document-to-copy", w.Item("docs/frame.asm"), "--target-directory", w.Item("out"), "--mode-name", "Copy", "--profile-name", "Numbered")

            Assert.Equal(ExitCode.Success, result.Code)
            Assert.Equal({"A-100.asm", "P-200.part", "P-300.part"}, Directory.GetFiles(w.Item("out")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
            ' The copies' references are rewritten to the new names. This includes plate's
            ' ../bolt.part, which now points at P-200.part beside it.
            Assert.Equal({"P-200.part", "P-300.part"}, XElement.Load(w.Item("out/A-100.asm")).Elements("Reference").Select(Function(r) r.Value))
            Assert.Equal("P-200.part", XElement.Load(w.Item("out/P-300.part")).Element("Reference").Value)
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesTheFormatAndPrintSpools()
        Using w As New Workspace
            ' Pdf fills {PartNumber}-{Revision} from frame.asm, giving A-100-A.pdf.
            Assert.Equal(ExitCode.Success, w.Run("Export", "--document-to-export", w.Item("docs/frame.asm"), "--target-directory", w.Item("out"), "--profile-name", "Pdf").Code)
            Assert.Contains("Revision: A", File.ReadAllText(w.Item("out/A-100-A.pdf")))

            ' E2 is found by Id with no mode given. Its Printer, Plotter, sends the output to the
            ' PRINTER_SPOOL folder under the printer's name, using the document's file name with
            ' .prn.
            Assert.Equal(ExitCode.Success, w.Run("print", "-d", w.Item("docs/bolt.part"), "-p", "E2").Code)
            Assert.Contains("PartNumber: P-200", File.ReadAllText(w.Item("spool/Plotter/bolt.prn")))
        End Using
    End Sub

    <Fact>
    Public Sub AProfileFoundByNameTakesTheModeGivenAndByIdNeedsNone()
        Using w As New Workspace
            ' Numbered exists in both Copy and Properties. Naming mode M3 by Id picks C2, whose
            ' {FileName}-copy keeps the extension.
            Assert.Equal(ExitCode.Success, w.Run("Copy", "-d", w.Item("docs/bolt.part"), "-td", w.Item("out"), "-m", "M3", "-p", "Numbered").Code)
            Assert.True(File.Exists(w.Item("out/bolt-copy.part")))
            ' C1 belongs to mode Copy, yet finding it by Id succeeds even though mode Properties
            ' is given.
            Assert.Equal(ExitCode.Success, w.Run("Copy", "-d", w.Item("docs/bolt.part"), "-td", w.Item("out"), "-m", "Properties", "-p", "C1").Code)
            Assert.True(File.Exists(w.Item("out/P-200.part")))

            Dim unknownMode = w.Run("Copy", "-d", w.Item("docs/bolt.part"), "-m", "Nope", "-p", "Numbered")
            Assert.Equal(ExitCode.Error, unknownMode.Code)
            Assert.Contains("Mode 'Nope' not found.", unknownMode.Output)
            Assert.Contains("CopyProfile 'Nope' not found.", w.Run("Copy", "-d", w.Item("docs/bolt.part"), "-p", "Nope").Output)
        End Using
    End Sub

    <Fact>
    Public Sub MistakesEndInOneMessageAndError()
        Using w As New Workspace
            ' bolt.part has no Revision, so {Revision} in the Pdf file name can't be filled and
            ' the run ends in Error.
            Dim missingProperty = w.Run("Export", "-d", w.Item("docs/bolt.part"), "-td", w.Item("out"), "-p", "Pdf")
            Assert.Equal(ExitCode.Error, missingProperty.Code)
            Assert.Contains("'bolt.part' has no property 'Revision'.", missingProperty.Output)

            Assert.Contains("not found.", w.Run("Copy", "-d", w.Item("docs/missing.part"), "-p", "C1").Output)
            ' With neither -d nor --use-cad-session, there is no document to work on.
            Assert.Contains("No active document.", w.Run("Copy", "-td", w.Item("out"), "-p", "C1").Output)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutADocumentTheActiveDocumentOfTheRunningSessionIsUsed()
        Using w As New Workspace
            Environment.SetEnvironmentVariable("CAD_ACTIVE_DOCUMENT", w.Item("docs/bolt.part"))

            ' The environment variable alone isn't enough. The same run succeeds once
            ' --use-cad-session comes before the command.
            Assert.Equal(ExitCode.Error, w.Run("Copy", "-td", w.Item("out"), "-p", "C1").Code)
            Assert.Equal(ExitCode.Success, w.Run("--use-cad-session", "Copy", "-td", w.Item("out"), "-p", "C1").Code)
            Assert.True(File.Exists(w.Item("out/P-200.part")))
        End Using
    End Sub

    <Fact>
    Public Sub TheVaultGivesTheLatestVersionBeforeTheOperationAndAnUnknownVaultStopsIt()
        Using w As New Workspace
            ' The vault copy carries P-201, so the copied file's name shows that the latest
            ' version replaced docs/bolt.part before the copy ran.
            w.Write("vaults/Main/bolt.part", <Document><Property Name="PartNumber">P-201</Property></Document>)

            Assert.Equal(ExitCode.Success, w.Run("--vault-name", "Main", "--vault-user-name", "me", "--vault-get-latest-version", "Copy", "-d", w.Item("docs/bolt.part"), "-td", w.Item("out"), "-p", "C1").Code)
            Assert.True(File.Exists(w.Item("out/P-201.part")))

            ' Vault Other has no folder under PDM_VAULTS, so login fails. Because out2 is never
            ' created, the copy never started.
            Dim unknown = w.Run("--vault-name", "Other", "--vault-user-name", "me", "Copy", "-d", w.Item("docs/bolt.part"), "-td", w.Item("out2"), "-p", "C1")
            Assert.Equal(ExitCode.Error, unknown.Code)
            Assert.Contains("Can't log in to vault 'Other' as 'me'.", unknown.Output)
            Assert.False(Directory.Exists(w.Item("out2")))
        End Using
    End Sub

End Class

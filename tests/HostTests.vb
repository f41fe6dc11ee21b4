Imports SolbeLia.CustomWorks.Settings

Public Class HostTests

    <Fact>
    Public Sub SessionsAreCreatedUsedAndPurged()
        Using w As New Workspace
            ' Creating a session needs a target directory.
            Assert.Equal(ExitCode.Error, w.Run("CreateSession").Code)
            Assert.Equal(ExitCode.Success, w.Run("CreateSession", "--target-directory", w.Item("sessions")).Code)
            ' The registry, read after the run, holds the id of the session just created; its
            ' folder lies under the given target directory.
            Dim registry As New SessionRegistry
            Dim sessionPath = w.Item("sessions/" & registry.CurrentSession)
            Assert.Equal(sessionPath, registry.CurrentSessionPath)

            ' With --use-current-session and no -td, the export lands in the session folder.
            Assert.Equal(ExitCode.Success, w.Run("Export", "--use-current-session", "-d", w.Item("docs/frame.asm"), "-p", "E1").Code)
            Assert.True(File.Exists(Path.Combine(sessionPath, "A-100-A.pdf")))

            ' Purging deletes the session folder and leaves no current session. After that, a
            ' second purge and --use-current-session both fail, and so does purging an unknown
            ' --session-id.
            Assert.Equal(ExitCode.Success, w.Run("PurgeSession").Code)
            Assert.False(Directory.Exists(sessionPath))
            Dim again = w.Run("PurgeSession")
            Assert.Equal(ExitCode.Error, again.Code)
            Assert.Contains("No active session to purge.", again.Output)
            Assert.Equal(ExitCode.Error, w.Run("PurgeSession", "--session-id", "nope").Code)
            Assert.Contains("No active session found", w.Run("Copy", "--use-current-session", "-d", w.Item("docs/frame.asm"), "-p", "C1").Output)
        End Using
    End Sub

    <Fact>
    Public Sub TheProfileGivenIsActiveForTheRunAndTheEarlierOneAfterIt()
        Using w As New Workspace
            w.Write("earlier.xml", <Profile><Mode Name="Copy"/></Profile>)
            ' earlier.xml is the active profile before the run. The run uses the workspace
            ' profile, and afterwards the setting points at earlier.xml again.
            Dim settings As New ApplicationSettings With {.ActiveProfile = w.Item("earlier.xml")}

            Assert.Equal(ExitCode.Success, w.Run("Copy", "-d", w.Item("docs/bolt.part"), "-td", w.Item("out"), "-p", "C1").Code)
            Assert.Equal(w.Item("earlier.xml"), settings.ActiveProfile)

            ' This calls the host directly rather than through Run, so the missing profile is the
            ' only --profile-path given. A profile that doesn't exist ends the run in Error.
            Dim missing = New CommandLineApplication().Run({"--profile-path", w.Item("nope.xml"), "SynchronizeLists"})
            Assert.Equal(ExitCode.Error, missing)
        End Using
    End Sub

    <Fact>
    Public Sub TheLogKeepsTheFeedsAndTheTraceLevelFiltersThem()
        Using w As New Workspace
            Dim quiet = w.Run("--trace-level", "Error", "--log-file-name", w.Item("log.xml"), "Copy", "-d", w.Item("docs/missing.part"), "-p", "C1")

            Assert.Equal(ExitCode.Error, quiet.Code)
            ' The log file keeps each feed with the level it was written at.
            Assert.Equal("Error", XElement.Load(w.Item("log.xml")).Element("Feed").@Level)
            ' The Copied message ranks below Error, so trace level Error drops it; without -t it
            ' is printed.
            Assert.DoesNotContain("Copied", w.Run("-t", "Error", "Copy", "-d", w.Item("docs/bolt.part"), "-td", w.Item("out"), "-p", "C1").Output)
            Assert.Contains("Copied", w.Run("Copy", "-d", w.Item("docs/bolt.part"), "-td", w.Item("out"), "-p", "C1").Output)
        End Using
    End Sub

End Class

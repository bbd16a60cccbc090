''' <summary>
''' Runs the tool in an empty folder without a site, answers "Initialization Error", and checks it
''' reports the missing program and leaves no script.ss.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub WithoutProgramExeShowsInitializationErrorAndDownloadsNothing()
        Dim folder = Directory.CreateTempSubdirectory().FullName
        Dim run = ToolRun.Start(folder, "", 0, "Initialization Error")
        Assert.True(run.Exited)
        Assert.Contains(strCAppExe & " not found!", run.Output)
        Assert.False(File.Exists(Path.Combine(folder, "script.ss")))
    End Sub
End Class

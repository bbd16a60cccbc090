Public Class StartTests
    <Fact>
    Public Sub WithoutProgramExeShowsInitializationErrorAndDownloadsNothing()
        Dim folder = Directory.CreateTempSubdirectory().FullName
        Dim run = ToolRun.Start(folder, "", "Initialization Error")
        Assert.True(run.AnsweredAll)
        Assert.Contains(strCAppExe & " not found!", run.Output)
        Assert.False(File.Exists(Path.Combine(folder, "script.ss")))
    End Sub
End Class

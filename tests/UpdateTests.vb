Public Class UpdateTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folders and its own
    ''' site port.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Site As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Port As Integer = ToolRun.StartSite(Site)

    ''' <summary>Writes the update script where the tool's fixed address points: a [file] line for each pair of download name and file to replace.</summary>
    Private Sub WriteScript(ParamArray downloadAndReplace() As String)
        Dim lines As New List(Of String) From {"""[program]=Sample"""}
        ' Arguments come in pairs. For ("Program.ex_", strCAppExe, "Notes.tx_", "Notes.txt"), i
        ' takes the values 0 and 2, which gives two [file] lines. An odd count would fail on i +
        ' 1.
        For i = 0 To downloadAndReplace.Length - 1 Step 2
            lines.Add($"""[file]=http://127.0.0.1:{Port}/{downloadAndReplace(i)}={downloadAndReplace(i + 1)}""")
        Next
        ' The site maps a request path into Site, so the script must sit under apps/tqdefiler to
        ' be found.
        Directory.CreateDirectory(Path.Combine(Site, "apps", "tqdefiler"))
        File.WriteAllLines(Path.Combine(Site, "apps", "tqdefiler", "script.ss"), lines)
    End Sub

    Private Sub WriteFile(folderPath As String, name As String, content As String)
        File.WriteAllText(Path.Combine(folderPath, name), content)
    End Sub

    Private Function ReadFile(name As String) As String
        Return File.ReadAllText(Path.Combine(Folder, name))
    End Function

    <Fact>
    Public Sub UpdatesProgramAndListedFileInProgramFolder()
        WriteFile(Folder, strCAppExe, "old program")
        WriteFile(Folder, "Notes.txt", "old notes")
        WriteFile(Site, "Program.ex_", "new program")
        WriteFile(Site, "Notes.tx_", "new notes")
        WriteScript("Program.ex_", strCAppExe, "Notes.tx_", "Notes.txt")

        ' The restart after "Success!" fails on this machine; its dialog is answered and not judged.
        Dim run = ToolRun.Start(Folder, "", Port, "Downloading!", "Success!", strCAppTitle)
        Assert.True(run.Answered >= 2)
        Assert.Equal("new program", ReadFile(strCAppExe))
        Assert.Equal("new notes", ReadFile("Notes.txt"))
        ' After an update, the downloaded script is expected not to remain in the program folder.
        Assert.False(File.Exists(Path.Combine(Folder, "script.ss")))
        Assert.Contains("Update successful!", run.Output)
    End Sub

    <Fact>
    Public Sub UpdatesProgramNamedOnCommandLine()
        WriteFile(Folder, "Sample.exe", "old program")
        WriteFile(Site, "Program.ex_", "new program")
        WriteScript("Program.ex_", strCAppExe)

        ' The target comes from the command line, so the downloaded program must replace
        ' Sample.exe and must not create strCAppExe.
        Dim run = ToolRun.Start(Folder, "-$C:\Apps\Sample.exe", Port, "Downloading!", "Success!", strCAppTitle)
        Assert.True(run.Answered >= 2)
        Assert.Equal("new program", ReadFile("Sample.exe"))
        Assert.False(File.Exists(Path.Combine(Folder, strCAppExe)))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SiteFaultShowsErrorDialogAndReplacesNothing(scriptOnSite As Boolean)
        ' Without a script on the site its download fails; with one, the file it lists is missing.
        WriteFile(Folder, strCAppExe, "old program")
        ' With no script written, Site stays empty and the tool's script request gets a 404.
        If scriptOnSite Then WriteScript("Program.ex_", strCAppExe)

        ' With a script on the site, a "Downloading!" dialog comes before the error. Exited holds
        ' only if every listed dialog was answered and the tool quit in time.
        Dim run = ToolRun.Start(Folder, "", Port, If(scriptOnSite, {"Downloading!", strCAppTitle}, {strCAppTitle}))
        Assert.True(run.Exited)
        Assert.Equal("old program", ReadFile(strCAppExe))
    End Sub
End Class

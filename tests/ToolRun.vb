<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the built tool with mono in a folder, as a user would, and answers its dialogs by title with xdotool.</summary>
Public Class ToolRun
    Private Const Seconds As Integer = 30

    Public Output As String
    Public AnsweredAll As Boolean = True

    Public Shared Function Start(folder As String, arguments As String, ParamArray dialogTitles() As String) As ToolRun
        Dim tool As String = Path.Combine(AppContext.BaseDirectory, "RalleLio.exe")
        Dim info As New ProcessStartInfo("mono", """" & tool & """ " & arguments) With {
            .WorkingDirectory = folder, .RedirectStandardOutput = True, .UseShellExecute = False}
        Dim run As New ToolRun
        Using process As Process = Process.Start(info)
            Dim output = process.StandardOutput.ReadToEndAsync()
            For Each title In dialogTitles
                Using xdotool = Process.Start("xdotool", {"search", "--sync", "--name", title, "key", "Return"})
                    If Not xdotool.WaitForExit(Seconds * 1000) Then xdotool.Kill()
                    If Not xdotool.HasExited OrElse xdotool.ExitCode <> 0 Then run.AnsweredAll = False
                End Using
                If Not run.AnsweredAll Then Exit For
            Next
            If Not run.AnsweredAll OrElse Not process.WaitForExit(Seconds * 1000) Then process.Kill()
            run.Output = output.Result
        End Using
        Return run
    End Function
End Class

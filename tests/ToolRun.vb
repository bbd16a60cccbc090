<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the built tool with mono in a folder, as a user would, and answers its dialogs by title with xdotool.</summary>
Public Class ToolRun
    Private Const Seconds As Integer = 30

    Public Output As String
    Public Answered As Integer
    Public Exited As Boolean

    ''' <summary>Runs the tool; with a site port other than 0, http_proxy points it at the stand-in site on that port.</summary>
    Public Shared Function Start(folder As String, arguments As String, sitePort As Integer, ParamArray dialogTitles() As String) As ToolRun
        Dim tool As String = Path.Combine(AppContext.BaseDirectory, "RalleLio.exe")
        Dim info As New ProcessStartInfo("mono", """" & tool & """ " & arguments) With {
            .WorkingDirectory = folder, .RedirectStandardOutput = True, .UseShellExecute = False}
        If sitePort <> 0 Then info.Environment("http_proxy") = "http://127.0.0.1:" & sitePort
        Dim run As New ToolRun
        Using process As Process = Process.Start(info)
            Dim output = process.StandardOutput.ReadToEndAsync()
            For Each title In dialogTitles
                Using xdotool = Process.Start("xdotool", {"search", "--sync", "--name", title, "key", "Return"})
                    If Not xdotool.WaitForExit(Seconds * 1000) Then xdotool.Kill()
                    If Not xdotool.HasExited OrElse xdotool.ExitCode <> 0 Then Exit For
                End Using
                run.Answered += 1
            Next
            run.Exited = run.Answered = dialogTitles.Length AndAlso process.WaitForExit(Seconds * 1000)
            If Not run.Exited Then process.Kill()
            run.Output = output.Result
        End Using
        Return run
    End Function

    ''' <summary>Serves a folder with the stand-in update site on a free port of 127.0.0.1 and returns the port.</summary>
    Public Shared Function StartSite(folder As String) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim server As New Thread(Sub() UpdateSite.Serve(listener, folder)) With {.IsBackground = True}
        server.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function
End Class

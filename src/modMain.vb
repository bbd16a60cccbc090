''' <summary>
''' Updates an installed program in place. It takes the executable name from the command line or a
''' fixed default, downloads an update script over HTTP, then downloads every file the script lists
''' into the working directory. Only after all downloads finish is each downloaded file renamed over
''' its target, with the first one going over the program executable, and the program is then
''' relaunched. Progress goes to the console, and each failure shows a message box and ends the
''' process.
''' </summary>
Module modMain

    'Public Constants
    Public Const strCAppTitle As String = "BelsaRia's TQ Defiler.NET Update Tool"
    Public Const strCAppExe As String = "TQDefilerNET.exe"

    'Private Variables
    Private strProgramExe As String   'Filename of the application .EXE to be updated
    ''' <summary>
    ''' Taken from the script's [program] entry and shown only in the final success message; stays
    ''' unset if the script has no such entry.
    ''' </summary>
    Private strProgram As String  'Program "name" to display

    Public Sub Main()

        'Local Variables
        Dim intFile As Integer  'File index for reading the update script file
        Dim strTemp As String   'String temp, used with file reading
        Dim vaParsed As Object  'Generic dynamic var for storing arrays
        Dim vaFileParsed As Object  'Parsed parts of a file's download address
        ' Both arrays start with one element so slot 0 stays empty; each [file] entry grows both
        ' by one, keeping a download and its target at the same index from 1 upward.
        Dim vaDownFile(0) As String 'Array of files to be downloaded(temp)
        Dim vaRepFile(0) As String  'Array of files to be replaced(final)
        Dim i As Integer    'Generic use integer... mostly for parsing loops

        'Display application information and configure console window
        Console.Title = strCAppTitle
        Console.Write("=================================================================")
        Console.WriteLine()
        Console.Write(strCAppTitle & " V" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)
        Console.WriteLine()
        Console.Write(My.Application.Info.Copyright)
        Console.WriteLine()
        Console.WriteLine()
        Console.Write("This tool will update your TQ Defiler.NET program to the latest version.")
        Console.WriteLine()
        Console.Write("(Requires internet access.)")
        Console.WriteLine()
        Console.Write("=================================================================")
        Console.WriteLine()
        Console.WriteLine()

        'Examine commandline parameters
        vaParsed = Split(Environment.CommandLine, "-$")
        ' With no "-$" marker the split yields a single element, so the default executable must
        ' exist in the working directory or the process ends.
        If UBound(vaParsed) = 0 Then
            'No commandline parameters, check directory for program exe
            If FileIO.FileSystem.FileExists(strCAppExe) = True Then
                strProgramExe = strCAppExe
            Else
                Console.Write("TQDefilerNET.exe not found!  Program executable unknown, please run this program from the application it was created for!")
                MsgBox("This program cannot be run by itself.", vbExclamation, "Initialization Error")
                End
            End If
        Else
            'Parse program exe from commandline parameters
            vaParsed = Split(vaParsed(UBound(vaParsed)), "\")
            ' Takes the text after the last "-$" and keeps its last backslash segment, so
            ' "-$C:\Games\App.exe" gives "App.exe".
            strProgramExe = vaParsed(UBound(vaParsed))
        End If

        'Download update script file
        If FileIO.FileSystem.FileExists("script.ss") = True Then FileIO.FileSystem.DeleteFile("script.ss")
        Console.Write("Downloading update script file...")
        Try
            My.Computer.Network.DownloadFile("http://www.tqdefiler-updates.example/apps/tqdefiler/script.ss", "script.ss")
        Catch ex As Exception
            MsgBox("Failed to download the required update script file.  Update failed." & vbNewLine & vbNewLine _
                & "Exception Description:" & ControlChars.NewLine & ex.Message & vbNewLine & vbNewLine _
                & "Exception Method:" & ControlChars.NewLine & ex.TargetSite.ToString(), vbExclamation, strCAppTitle)
            End
        End Try
        Console.Write("complete.")
        Console.WriteLine()
        If FileIO.FileSystem.FileExists("script.ss") = False Then
            MsgBox("Update script not found! Exiting!", vbExclamation, "No Update Script!")
            End
        End If

        'Download/Parse file contained
        intFile = FreeFile()
        MsgBox("Update script has been downloaded, this tool will now parse and download the required files for updating, depending on your internet connection this may take some time.  Please do not close this program until it has completed!", vbInformation, "Downloading!")
        Console.Write("Parsing script file.")
        Console.WriteLine()
        Console.WriteLine()
        Try
            FileOpen(intFile, "script.ss", OpenMode.Input)
            Do While Not EOF(intFile)
                'Read/Parse next line
                strTemp = LineInput(intFile)
                ' Blank lines are skipped before trimming, since trimming an empty string would
                ' fail on a negative length.
                If strTemp = "" Then Continue Do
                ' Drops the first and last character of the line, so a 12-character line leaves
                ' 10; the keyword checked below, brackets included, must sit inside those outer
                ' characters.
                strTemp = Left(strTemp, Len(strTemp) - 1)
                strTemp = Right(strTemp, Len(strTemp) - 1)
                ' After splitting on "=", field 0 is the keyword, field 1 the program name or a
                ' download URL, and for [file] field 2 the name the downloaded file will replace.
                vaParsed = Split(strTemp, "=")

                Select Case LCase(vaParsed(0))
                    Case "[program]"
                        strProgram = vaParsed(1)
                    Case "[file]"
                        ' The last "/" segment of the URL becomes the local file name, so a URL
                        ' ending in /bin/tool.dll downloads to tool.dll in the working directory.
                        vaFileParsed = Split(vaParsed(1), "/")
                        ReDim Preserve vaDownFile(UBound(vaDownFile) + 1)
                        ReDim Preserve vaRepFile(UBound(vaRepFile) + 1)
                        vaDownFile(UBound(vaDownFile)) = vaFileParsed(UBound(vaFileParsed))
                        vaRepFile(UBound(vaRepFile)) = vaParsed(2)
                        Console.Write("Downloading " & vaRepFile(UBound(vaDownFile)) & "...")
                        ' An existing file of that name is removed first so the download writes a
                        ' fresh copy.
                        If FileIO.FileSystem.FileExists(vaFileParsed(UBound(vaFileParsed))) = True Then FileIO.FileSystem.DeleteFile(vaFileParsed(UBound(vaFileParsed)))
                        My.Computer.Network.DownloadFile(vaParsed(1), vaFileParsed(UBound(vaFileParsed)))
                        Console.Write("complete.")
                        Console.WriteLine()
                End Select
            Loop
            Console.WriteLine()
            Console.Write("Parsing complete.")
            Console.WriteLine()
            Console.WriteLine()
            FileClose(intFile)
        Catch ex As Exception
            MsgBox("Failed to parse script file.  Closing..." & vbNewLine & vbNewLine _
                & "Exception Description:" & ControlChars.NewLine & ex.Message & vbNewLine & vbNewLine _
                & "Exception Method:" & ControlChars.NewLine & ex.TargetSite.ToString(), vbExclamation, strCAppTitle)
            End
        End Try

        'Replace all files
        For i = 1 To UBound(vaDownFile)
            Try
                ' The first [file] entry in the script is always renamed over the program
                ' executable, whatever target name the script gives it, so its order in the script
                ' matters.
                If i = 1 Then
                    Console.Write("Replacing " & strProgramExe & "...")
                    ' The old file is deleted first because RenameFile throws if a file with the
                    ' new name already exists.
                    If FileIO.FileSystem.FileExists(strProgramExe) = True Then FileIO.FileSystem.DeleteFile(strProgramExe)
                    FileIO.FileSystem.RenameFile(vaDownFile(i), strProgramExe)
                Else
                    Console.Write("Replacing " & vaRepFile(i) & "...")
                    If FileIO.FileSystem.FileExists(vaRepFile(i)) = True Then FileIO.FileSystem.DeleteFile(vaRepFile(i))
                    FileIO.FileSystem.RenameFile(vaDownFile(i), vaRepFile(i))
                End If
                Console.Write("complete.")
                Console.WriteLine()
            Catch ex As Exception
                MsgBox("Failed to replace file " & vaRepFile(i) & ".  You may need to redownload.  Closing..." & vbNewLine & vbNewLine _
                    & "Exception Description:" & ControlChars.NewLine & ex.Message & vbNewLine & vbNewLine _
                    & "Exception Method:" & ControlChars.NewLine & ex.TargetSite.ToString(), vbExclamation, strCAppTitle)
                End
            End Try
        Next

        'Cleanup
        If FileIO.FileSystem.FileExists("script.ss") = True Then FileIO.FileSystem.DeleteFile("script.ss")

        'End program execution normally
        Console.WriteLine()
        Console.WriteLine()
        Console.Write("Update successful!")
        MsgBox("Program update was successful!  This tool will now restart the " & strProgram & " application.", vbInformation, "Success!")
        Try
            ' Shell starts the program without waiting, so the updater ends right after launching
            ' it.
            Shell(strProgramExe, vbNormalFocus, False)
        Catch ex As Exception
            MsgBox("Failed to restart the application!" & vbNewLine & vbNewLine _
                & "Exception Description:" & ControlChars.NewLine & ex.Message & vbNewLine & vbNewLine _
                & "Exception Method:" & ControlChars.NewLine & ex.TargetSite.ToString(), vbExclamation, strCAppTitle)
        End Try
        End

    End Sub

End Module

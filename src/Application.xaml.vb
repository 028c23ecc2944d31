Imports NLog
Imports System.Net
Imports System.IO
Imports System.Windows
Imports System.Reflection

Public Class Application

    ' Create a logger for this assembly.
    Dim Logger As Logger = LogManager.GetCurrentClassLogger()

    ' Location of the website where we can find the files.
    Private NetLoaderRoot = "https://update.example/NetLoader/"

    ' Handler for any unhandled exception to avoid the app going down with a generic dialog with full call stack.
    Private Sub UnhandledExceptionHandler(sender As Object, e As UnhandledExceptionEventArgs)

        ' When an unhandled exception has occured log it to NLog.
        Logger.Fatal(e.ExceptionObject, "Unhandled exception has crashed NetLoader 1!" & vbCrLf)
        Logger.Info("Exiting NetLoader with nonezero resultcode 1 to signal upstream that something went horribly wrong.")

        ' Also quit the current process with error code 1.
        Environment.Exit(1)

    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        ' Register the unhandled exception handler unless we're debugging in Visual Studio.
        If Not Debugger.IsAttached Then
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
        End If

        ' Log "Starting NetLoader 1" to make it clear where the started a proper startup
        ' because in case of a sometimes occuring crash, there are two sessions in the logs and
        ' it is not completely clear which log messages belong to the crashing (this) session and which
        ' from the new session which got started by Inno Setup, again.
        Logger.Info("Starting NetLoader 1.")

        ' Exit if we're being run without arguments, since then Inno Setup didn't open
        ' .exe file.
        If Environment.GetCommandLineArgs.Count = 1 Then
            Throw New Exception("NetLoader 1 cannot be run directly!")
        End If

        ' Concatenate all of our command line arguments so we keep everything from InnoSetupExeFileNamePath.
        ' May be overly elaborate since Inno Setup probably passes InnoSetupExeFileNamePath as a single argument
        ' without splitting it into several, but reconstructing it like this doesn't hurt.
        Logger.Info("Reconstructing InnoSetupExeFileNamePath argument(s).")

        Dim InnoSetupExeFileNamePath As String = ""
        For i = 1 To Environment.GetCommandLineArgs.Count - 1 ' 0 is not an argument ("having eaten command line"), so start at 1.
            InnoSetupExeFileNamePath += Environment.GetCommandLineArgs(i) & " "
        Next

        ' Trim trailing space.
        InnoSetupExeFileNamePath = InnoSetupExeFileNamePath.TrimEnd(" ")
        Logger.Info("InnoSetupExeFileNamePath argument(s) reconstructed as: {0}", InnoSetupExeFileNamePath)

        ' Get the filename from InnoSetupExeFileNamePath.
        Logger.Info("Extracting just the filename from InnoSetupExeFileNamePath.")
        Dim InnoSetupExeFileName As String = Path.GetFileNameWithoutExtension(InnoSetupExeFileNamePath)

        Logger.Info("InnoSetupExeFileName is: {0}.", InnoSetupExeFileName)

        Logger.Info("Calculating NetLoader 2 directory.")
        Dim NetLoader2Dir As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "NetLoader2")

        ' Create NetLoader 2 directory if it doesn't exist.
        Logger.Info("Creating NetLoader 2 directory.")
        Directory.CreateDirectory(NetLoader2Dir)
        Logger.Info("NetLoader 2 directory created at: {0}", NetLoader2Dir)

        ' Restrict the SecurityProtocol to contacting the site over HTTPS using TLS 1.1 or TLS 1.2, not the broken SSL 3.0 or TLS 1.0.
        Logger.Info("Restricting the SecurityProtocol to TLS 1.1 or 1.2.")
        Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        ' Download the instruction file specifying which files to download for NetLoader 2 which itself handles the selfupdate of NetLoader 1.
        Dim NetLoader2DownloadInstructionFileUrl = NetLoaderRoot & "NetLoader SelfUpdate/NetLoader 2/NetLoader Instructions.txt"
        Logger.Info("Downloading NetLoader 2 download instructions from URL: {0}", NetLoader2DownloadInstructionFileUrl)
        Dim myWebClient As WebClient = New WebClient()
        Dim NetLoader2DownloadInstructionFileContents As String = ""
        Const maxAttempts = 10
        For i = 1 To maxAttempts
            Try
                NetLoader2DownloadInstructionFileContents = myWebClient.DownloadString(NetLoader2DownloadInstructionFileUrl)

                ' Succeeded, no need to keep trying, so exit the for loop.
                Exit For

            Catch ex As Exception

                Logger.Warn(ex, "Failed to download. Retrying.")

                ' If we're on our last attempt rethrow the original exception which caused the failure.
                If i = maxAttempts Then
                    Throw
                End If

                System.Threading.Thread.Sleep(TimeSpan.FromSeconds(1))
            End Try
        Next
        Logger.Info("Download successful.")

        Logger.Info("Loading the NetLoader 2 download instructions:" & vbCrLf & "{0}", NetLoader2DownloadInstructionFileContents)
        Dim NetLoader2DownloadInstructions As String() = NetLoader2DownloadInstructionFileContents.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)

        If NetLoader2DownloadInstructions.Count < 1 Then
            Throw New Exception("No download instructions present!")
        End If

        Logger.Info("Successfully loaded the NetLoader 2 download instructions.")

        ' Do all of the instructed copy operations.
        Logger.Info("Iterating over download instructions.")
        For Each instruction In NetLoader2DownloadInstructions
            Dim source = NetLoaderRoot & "NetLoader SelfUpdate/NetLoader 2/" & instruction.TrimEnd(" ")
            Dim destination = Path.Combine(NetLoader2Dir, instruction)
            If Not IsInsideDirectory(destination, NetLoader2Dir) Then
                Throw New Exception("Download instruction points outside the NetLoader 2 directory: " & instruction)
            End If
            Logger.Info("Downloading file from {0} to {1}.", source, destination)
            ' Attempt to download this file 10 times in case of failure.
            For i = 1 To maxAttempts
                Try
                    myWebClient.DownloadFile(source, destination)

                    ' Succeeded, no need to keep trying, so exit the for loop.
                    Exit For

                Catch ex As Exception

                    Logger.Warn(ex, "Failed to download. Retrying.")

                    ' If we're on our last attempt rethrow the original exception which caused the failure.
                    If i = maxAttempts Then
                        Throw
                    End If

                    System.Threading.Thread.Sleep(TimeSpan.FromSeconds(1))
                End Try
            Next
            Logger.Info("Download successful.")
        Next

        Logger.Info("Processed all copy instructions.")

        Dim NetLoader2Path = Path.Combine(NetLoader2Dir, "NetLoader2.exe")

        ' Prepare arguments.
        Dim PackageNameAndAnyExeArguments = "CalledByNetLoader1 " & InnoSetupExeFileName

        Logger.Info("Attempting to start NetLoader 2: {0} with arguments: {1}", NetLoader2Path, PackageNameAndAnyExeArguments)
        Dim process = System.Diagnostics.Process.Start(New ProcessStartInfo(NetLoader2Path) With {
            .Arguments = PackageNameAndAnyExeArguments,
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True
        })
        Logger.Info("NetLoader 2 launched")

        ' Drain the redirected output and error streams so NetLoader 2 never blocks on a full pipe.
        process.BeginOutputReadLine()
        process.BeginErrorReadLine()

        ' Wait for command to exit.
        Logger.Info("Waiting for NetLoader 2 to finish executing.")
        process.WaitForExit()
        Logger.Info("NetLoader 2 finished execution.")

        ' Read exit code from NetLoader 2
        Logger.Info("Reading NetLoader 2 exit code.")
        Select Case process.ExitCode
            Case 0 ' 0 = succes, so pass 0 to Inno Setup
            Logger.Info("Received resultcode zero from NetLoader 2. All good. Exiting NetLoader 1 with the same resultcode to signal it back upstream to Inno Setup.")
            Environment.Exit(0)

            Case 657 ' 657 = cancelled, so pass 657 to Inno Setup
            Logger.Info("Received nonezero resultcode {0} from NetLoader 2. Exiting NetLoader 1 with the same resultcode to signal it back upstream to Inno Setup.", process.ExitCode)
            Environment.Exit(process.ExitCode)

            Case Else ' other error

            ' Pass on other exit codes straight to Inno Setup/upstream.
            ' Any non-zero exit code makes Inno Setup show the "Setup failed with code XXX" after deploying this application.
            Logger.Fatal("Received nonezero resultcode {0} from NetLoader 2. Exiting NetLoader 1 with the same resultcode to signal it back upstream to Inno Setup.", process.ExitCode)
            Environment.Exit(process.ExitCode)
        End Select

    End Sub

    ' Checks whether a path resolves to the given directory or to a location below it.
    Private Function IsInsideDirectory(candidatePath As String, baseDirectory As String) As Boolean
        Dim fullBase As String = Path.GetFullPath(baseDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim fullCandidate As String = Path.GetFullPath(candidatePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Return String.Equals(fullCandidate, fullBase, StringComparison.OrdinalIgnoreCase) OrElse
            fullCandidate.StartsWith(fullBase & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class

''' <summary>
''' Starts programs the way the README does: stubs/ on PATH and the given folder on MONO_PATH.
''' </summary>
Friend Module TestRun
    Public ReadOnly BinFolder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Four levels up from the test binaries; Run puts this folder first on PATH so its programs
    ''' shadow same-named ones.
    ''' </summary>
    Public ReadOnly StubsFolder As String = Path.GetFullPath(Path.Combine(BinFolder, "../../../../stubs"))

    Public Function Run(ByVal file As String, ByVal args As String, ByVal folder As String, Optional ByVal monoPath As String = "") As String
        Dim info As New ProcessStartInfo(file, args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.WorkingDirectory = folder
        info.EnvironmentVariables("PATH") = StubsFolder + ":" + Environment.GetEnvironmentVariable("PATH")
        ' Always overwritten, so the empty default gives no lookup folder instead of the caller's.
        info.EnvironmentVariables("MONO_PATH") = monoPath
        Dim objProcess As Process = Process.Start(info)
        ' Only stdout is captured, and it is read fully before WaitForExit so a full pipe cannot
        ' stall the child.
        Dim text As String = objProcess.StandardOutput.ReadToEnd()
        objProcess.WaitForExit()
        Return text
    End Function

    Public Function RunFusion(ByVal args As String, ByVal folder As String, Optional ByVal monoPath As String = "") As String
        ' The Fusion.exe path is quoted so spaces in BinFolder survive, while args pass through
        ' unquoted.
        Return Run("mono", """" + Path.Combine(BinFolder, "Fusion.exe") + """ " + args, folder, monoPath)
    End Function
End Module

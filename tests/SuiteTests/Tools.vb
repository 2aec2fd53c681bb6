''' <summary>
''' Finds the built programs and runs them under Mono as their own processes.
''' </summary>
Public Module Tools

    Public ReadOnly Property RepoRoot As String
        Get
            Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While Not File.Exists(Path.Combine(d.FullName, "Directory.Build.props"))
                d = d.Parent
            End While
            Return d.FullName
        End Get
    End Property

    ''' <summary>The build output folder of one part, e.g. "serialinst".</summary>
    Public Function BuiltDir(part As String) As String
        Return Path.Combine(RepoRoot, part, "src", "bin", "Debug")
    End Function

    ''' <summary>A fresh folder holding a copy of a part's build output.</summary>
    Public Function CopyOfBuild(part As String) As String
        Dim dest As String = Path.Combine(Path.GetTempPath(), "suitetest-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dest)
        For Each f As String In Directory.GetFiles(BuiltDir(part))
            File.Copy(f, Path.Combine(dest, Path.GetFileName(f)))
        Next
        Return dest
    End Function

    ''' <summary>Starts a program under Mono, inside a network namespace when one is named.</summary>
    Public Function StartMono(exe As String, args As String, workDir As String, env As IDictionary(Of String, String), Optional netns As String = Nothing) As Process
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args)
        If netns IsNot Nothing Then psi = New ProcessStartInfo("ip", "netns exec " & netns & " mono """ & exe & """ " & args)
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.WorkingDirectory = workDir
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        If env IsNot Nothing Then
            For Each kv In env
                psi.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Return Process.Start(psi)
    End Function

    ''' <summary>Runs a program to its end and returns what it printed.</summary>
    Public Function RunMono(exe As String, args As String, env As IDictionary(Of String, String)) As String
        Dim p As Process = StartMono(exe, args, Path.GetDirectoryName(exe), env)
        Dim errTask = p.StandardError.ReadToEndAsync()
        Dim output As String = p.StandardOutput.ReadToEnd()
        Assert.True(p.WaitForExit(60000), "the program did not end")
        Return output & errTask.Result
    End Function

    ''' <summary>
    ''' Starts a Python stand-in from stubs/ (inside a network namespace when one is named) and
    ''' waits for its first line, which says that it listens.
    ''' </summary>
    Public Function StartStandIn(script As String, args As String, Optional netns As String = Nothing) As Process
        Dim command As String = """" & Path.Combine(RepoRoot, "stubs", script) & """ " & args
        Dim psi As New ProcessStartInfo("python3", command)
        If netns IsNot Nothing Then psi = New ProcessStartInfo("ip", "netns exec " & netns & " python3 " & command)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Dim p As Process = Process.Start(psi)
        p.StandardOutput.ReadLine()
        Return p
    End Function

    ''' <summary>Runs a command to its end; fails the test when it fails.</summary>
    Public Sub RunCommand(file As String, args As String)
        Dim psi As New ProcessStartInfo(file, args)
        psi.UseShellExecute = False
        psi.RedirectStandardError = True
        Dim p As Process = Process.Start(psi)
        Dim err As String = p.StandardError.ReadToEnd()
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New Xunit.Sdk.XunitException(file & " " & args & ": " & err)
    End Sub

End Module

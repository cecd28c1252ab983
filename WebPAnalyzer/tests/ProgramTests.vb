''' <summary>The program started as a user starts it, with mono.</summary>
Public Class ProgramTests

    ''' <summary>
    ''' Starts the program with args, its settings and scratch folder in a new folder, and returns
    ''' what it printed once done says it is done.
    ''' </summary>
    Private Shared Function Run(args As String, done As Func(Of String, Boolean)) As String
        ' Each run gets a fresh folder, so its settings and scratch files meet neither the tests'
        ' nor another run's.
        Dim home As String = Path.Combine(Path.GetTempPath(), "WebPAnalyzer.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(home)
        ' The quotes keep a path with spaces as one argument.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebPAnalyzer.exe") & """ " & args)
        psi.UseShellExecute = False
        ' Standard input is redirected and never written, so the program's console reader waits on
        ' it rather than on the test's own input.
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        ' mono puts temporary files and per-user data under these two variables, so both point
        ' into home.
        psi.EnvironmentVariables("TMPDIR") = home
        psi.EnvironmentVariables("XDG_DATA_HOME") = home
        Dim output As New Text.StringBuilder()
        Using program As Process = Process.Start(psi)
            AddHandler program.OutputDataReceived, Sub(sender, e)
                                                       ' Output lines arrive on another thread while
                                                       ' WaitFor reads the buffer, so both sides take the
                                                       ' lock.
                                                       SyncLock output
                                                           output.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
            program.BeginOutputReadLine()
            Dim finished As Boolean = WaitFor(Function()
                                                  SyncLock output
                                                      Return done(output.ToString())
                                                  End SyncLock
                                              End Function, 60)
            ' The program keeps running after it is done, so it is killed in every case before the
            ' result is checked.
            program.Kill()
            Assert.True(finished, "not done: " & output.ToString())
        End Using
        Return output.ToString()
    End Function

    <Fact>
    Public Sub TheStartLoadsEachAppPage()
        Run("", AddressOf AppPagesLoaded)
    End Sub

    <Fact>
    Public Sub AShowUrlStartShowsTheOriginalPageAlone()
        Server.Pages("/alone.html") = Text.Encoding.UTF8.GetBytes("<html><body>alone</body></html>")

        Dim output As String = Run("-showurl=" & Server.Root & "alone.html", Function(o) o.Contains("load " & Server.Root & "alone.html 200"))

        Assert.DoesNotContain("load app://", output)
    End Sub
End Class

''' <summary>
''' The program's main form on the tests' UI thread, made as the start makes it, with the pages of
''' site/ served on 127.0.0.1.
''' </summary>
Public Module Analyzer
    Public ReadOnly MainForm As frmMain
    Public ReadOnly Scratch As String = Path.Combine(Path.GetTempPath(), "WebPAnalyzer.Tests")

    Sub New()
        For Each file As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site"))
            Server.Pages("/" & Path.GetFileName(file)) = IO.File.ReadAllBytes(file)
        Next
        ' What the start does before it shows the main form (My/ApplicationEvents.vb).
        TEMP_ASSET_FOLDER = Scratch
        Directory.CreateDirectory(Scratch)
        clearTempFiles()
        gAssetManager = New AssetManager()

        MainForm = OnUi(Function()
                            Dim form As New frmMain()
                            form.Show()
                            Return form
                        End Function)
        WaitFor(Function() AppPagesLoaded(Printed()))
    End Sub

    ''' <summary>Whether output shows a load of each app:// page that the main form shows at the start.</summary>
    Public Function AppPagesLoaded(output As String) As Boolean
        Return {"ui-top", "nopage", "settings", "start", "about"}.All(Function(page) output.Contains("load app://" & page & ".html 200"))
    End Function

    ''' <summary>Types message as the page at pageUrl logs it and waits until text is printed after it; returns where the new output starts.</summary>
    Public Function TypeAndWaitFor(pageUrl As String, message As String, text As String) As Integer
        Dim start As Integer = Printed().Length
        Type(pageUrl & " " & message)
        Assert.True(WaitFor(Function() Printed().IndexOf(text, start) >= 0, 30), "not printed: " & text)
        Return start
    End Function
End Module

Imports System.Text.RegularExpressions
Imports Electrichromium
Imports Xilium.CefGlue

''' <summary>
''' All tests share the one main form that Analyzer makes and its printed output, so each test notes
''' where the output stands before it acts and reads only what comes after that point.
''' </summary>
Public Class AnalyzerTests
    ''' <summary>
    ''' Lines typed with this URL reach the main form as console messages of the top bar, the page
    ''' that receives the results( and loadComplete(); scripts.
    ''' </summary>
    Private Const TopBar As String = "app://ui-top.html"
    ''' <summary>
    ''' This is the settings instance the settings messages change, so the test reads back the
    ''' values the program stored.
    ''' </summary>
    Private Shared ReadOnly Settings As Global.WebPAnalyzer.My.MySettings = Global.WebPAnalyzer.My.MySettings.Default

    <Fact>
    Public Sub AnalysingAPageConvertsEachImageAndReportsTheSavingsWhenConversionsStop()
        ' Earlier tests leave their own WebPs in Scratch, so only the files that appear after this
        ' snapshot are counted.
        Dim webPsBefore As String() = Directory.GetFiles(Scratch, "*.webp")

        ' The "epnav~" message starts an analysis of the page, and the wait ends once the top bar
        ' is sent its results( call.
        Dim start As Integer = TypeAndWaitFor(TopBar, "epnav~" & Server.Root & "page.html", "script app://ui-top.html: results(")

        Dim output As String = Printed().Substring(start)
        Dim webPs As String() = Directory.GetFiles(Scratch, "*.webp").Except(webPsBefore).ToArray()
        ' Each of page.html's three images (img0.png, img1.png and img2.jpg) yields one new WebP.
        Assert.Equal(3, webPs.Length)
        Dim webPTotal As Long = webPs.Sum(Function(f) New FileInfo(f).Length)
        Dim originalTotal As Integer = {"/img0.png", "/img1.png", "/img2.jpg"}.Sum(Function(p) Server.Pages(p).Length)
        ' results( begins with the count, the WebP total and the original total; WebPs of 100, 200
        ' and 300 bytes would give "results(3,600,<sum of the three originals>,".
        Assert.Contains("results(3," & webPTotal & "," & originalTotal & ",", output)
        ' The report comes only after the load completes: loadComplete(); must appear before
        ' updateDetails(.
        Assert.True(output.IndexOf("script app://ui-top.html: loadComplete();") < output.IndexOf("updateDetails("))

        ' Each asset's row holds its original size, its WebP size and the saving, the largest saving first.
        Dim details As String = output.Substring(output.IndexOf("updateDetails("))
        Dim cells As Integer() = Regex.Matches(details, "text-align:right\\'\\u003e(-?[0-9,.]+)\\u003c").Cast(Of Match)().Select(Function(m) CInt(Regex.Replace(m.Groups(1).Value, "[^-0-9]", ""))).ToArray()
        Assert.Equal(9, cells.Length)
        ' The cells read row by row (original, WebP, saving), so the original sizes are cells 0, 3
        ' and 6.
        Assert.Equal(originalTotal, cells(0) + cells(3) + cells(6))
        Assert.Equal(webPTotal, cells(1) + cells(4) + cells(7))
        For row As Integer = 0 To 2
            Assert.Equal(cells(row * 3) - cells(row * 3 + 1), cells(row * 3 + 2))
        Next
        ' The savings in the third column must not rise down the rows.
        Assert.True(cells(2) >= cells(5) AndAlso cells(5) >= cells(8))
    End Sub

    <Fact>
    Public Sub AWebPLargerThanTheOriginalIsReportedAsAGain()
        ' gain.html holds one image, noise.png, which this check expects to come out larger as a
        ' WebP.
        Dim start As Integer = TypeAndWaitFor(TopBar, "epnav~" & Server.Root & "gain.html", "script app://ui-top.html: results(")

        Dim output As String = Printed().Substring(start)
        ' The pattern is the count 1, any WebP size, then noise.png's own size, followed by 0,0.
        Assert.Matches("results\(1,\d+," & Server.Pages("/noise.png").Length & ",0,0,", output)
        Assert.Contains("and gained", output)
    End Sub

    <Fact>
    Public Sub ALoadErrorSendsLoadCompleteAndNoResults()
        ' The page sits on a port from FreePort, so its load ends in an error rather than a
        ' document.
        Dim start As Integer = TypeAndWaitFor(TopBar, "epnav~http://127.0.0.1:" & FreePort() & "/gone.html", "script app://ui-top.html: loadComplete();")

        ' A results( call sent late would have a second to show up before the check.
        Thread.Sleep(1000)
        Assert.DoesNotContain("results(", Printed().Substring(start))
    End Sub

    <Fact>
    Public Sub NoAssetsSendNoResults()
        ' With the asset list emptied, doLoadComplete has nothing to report.
        gAssetManager.clearAssets()
        Dim start As Integer = Printed().Length

        OnUi(Sub()
                 MainForm._loading = True
                 MainForm.doLoadComplete()
             End Sub)

        Assert.Contains("script app://ui-top.html: loadComplete();", Printed().Substring(start))
        Assert.DoesNotContain("results(", Printed().Substring(start))
    End Sub

    <Fact>
    Public Sub AConversionRecordedWhileTheTickCountIsNegativeIsReportedToo()
        ' Past some 25 days of uptime the tick count is negative: the last conversion was 6 seconds
        ' ago where it still is, else just before the count came round to 0.
        Dim start As Integer = Printed().Length
        OnUi(Sub()
                 MainForm._loading = True
                 ' If TickCount is -10000, lastConversion is -16000, six seconds earlier. If
                 ' TickCount is 10000, it is -1.
                 lastConversion = Math.Min(-1, Environment.TickCount - 6000)
                 ' With _loading set, the running timer is expected to print loadComplete(); for
                 ' the top bar.
                 MainForm.Timer1.Enabled = True
             End Sub)

        Assert.True(WaitFor(Function() Printed().IndexOf("script app://ui-top.html: loadComplete();", start) >= 0))
    End Sub

    <Fact>
    Public Sub EveryBrowserKeepsTheSameOriginPolicyAndFileUrlsTheirOwn()
        For Each browser As PlumBrowser In {MainForm.BrowserTopUI, MainForm.BrowserHomeUI, MainForm.BrowserSettings, MainForm.BrowserAbout, MainForm.BrowserDetails, MainForm.BrowserWebP, MainForm.BrowserOriginalPage}
            ' These are the settings each browser was created with.
            Dim created As CefBrowserSettings = browser._IElectriChromiumHost.GetSettings()
            Assert.Equal(CefState.Enabled, created.WebSecurity)
            Assert.Equal(CefState.Disabled, created.UniversalAccessFromFileUrls)
            Assert.Equal(CefState.Disabled, created.FileAccessFromFileUrls)
        Next
    End Sub

    <Fact>
    Public Sub EachShowPageMessageBringsItsViewToTheFront()
        Dim views As New Dictionary(Of String, PlumBrowser) From {
            {"about", MainForm.BrowserAbout}, {"settings", MainForm.BrowserSettings}, {"details", MainForm.BrowserDetails},
            {"webp", MainForm.BrowserWebP}, {"home", MainForm.BrowserHomeUI}}

        For Each view As KeyValuePair(Of String, PlumBrowser) In views
            Type(TopBar & " showpage~" & view.Key)
            ' The view must be visible and first among the form's controls (child index 0), which
            ' puts it in front.
            Assert.True(WaitFor(Function() OnUi(Function() view.Value.Visible AndAlso MainForm.Controls.GetChildIndex(view.Value) = 0)), view.Key)
            ' Only the view just chosen may be visible among the five.
            Assert.Equal(1, OnUi(Function() views.Values.Where(Function(b) b.Visible).Count()))
        Next
    End Sub

    <Fact>
    Public Sub TheSettingsMessagesChangeTheSettingsAndSetDefaultsRestoresThem()
        Type("app://settings.html quality~50")
        Type("app://settings.html method~2")
        Type("app://settings.html cmdline~-mt")
        Assert.True(WaitFor(Function() Settings.quality = 50 AndAlso Settings.method = 2 AndAlso Settings.cmdline = "-mt"))

        Type("app://settings.html setdefaults~")
        ' setdefaults~ must bring back 75, 4 and an empty command line.
        Assert.True(WaitFor(Function() Settings.quality = 75 AndAlso Settings.method = 4 AndAlso Settings.cmdline = ""))
    End Sub

    <Fact>
    Public Sub TheSettingsPageGetsTheSettingsWhenItLoads()
        ' The check reads the whole output since the form was made, so the call printed when the
        ' settings page first loaded is found while the settings are still at their defaults.
        Assert.Contains("script app://settings.html: updateSettings(75,4,"""");", Printed())
    End Sub

    <Fact>
    Public Sub TheContextMenuOpensAtThePointClicked()
        Dim expected As Point = RightClick(MainForm.BrowserWebP, 30, 40)

        Assert.True(WaitFor(Function() OnUi(Function() MainForm.ContextMenuStrip1.Visible)))
        Assert.Equal(expected, OnUi(Function() MainForm.ContextMenuStrip1.Bounds.Location))
        ' Hiding the menu keeps later tests from finding it open.
        OnUi(Sub() MainForm.ContextMenuStrip1.Hide())
    End Sub
End Class

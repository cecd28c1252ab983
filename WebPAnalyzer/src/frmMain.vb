' Hosts the main analyzer window: embedded Chromium browser controls, each given its own handler
' object, showing a top UI page, a start page, settings, about, the page with WebP images, the
' original page, and a details report. DoNavigate loads a URL into the WebP browser, prepares the
' details page and sets _loading. doLoadComplete, also called by Timer1 once lastConversion is
' over five seconds old, builds an HTML report from gAssetManager and pushes it into the details
' and top UI pages through JavaScript. In gShowOriginalMode the form collapses everything except
' the original-page browser and shows it at full size.
Imports Electrichromium
Public Class frmMain


    ''' <summary>
    ''' Processes started from the two debugger menu items; closing this form asks each of them to
    ''' close its main window.
    ''' </summary>
    Public _debugger As New List(Of Process)

    Private Sub TestToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs)
        Dim newForm As New frmMain
        newForm.Show()
    End Sub

    ''' <summary>
    ''' Starts another copy of this application's executable, passing the WebP browser's
    ''' developer-tools URL as its command-line argument. Process.Start can return Nothing, which
    ''' FormClosing skips.
    ''' </summary>
    Private Sub DebuggerToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)

        _debugger.Add(System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\WebPAnalyzer.exe", Me.BrowserWebP.DevToolsURL()))

    End Sub

    ''' <summary>
    ''' Set by DoNavigate and Reload, and cleared by doLoadComplete, so a report is built only once
    ''' per load.
    ''' </summary>
    Public _loading As Boolean = False

    Private Sub frmMain_Activated(sender As Object, e As System.EventArgs) Handles MyBase.Activated
        ' A Static local in an instance method keeps one value per form instance, so this block
        ' runs on the first activation of each window only.
        Static _startedup As Boolean
        If _startedup = False Then
            If gShowOriginalMode Then
                Me.Text = "AldeBex Web Analyzer - Developer Tools Window"
                Me.BrowserOriginalPage.Navigate(gShowOriginalURL)
            End If

            _startedup = True
        End If


    End Sub

    ''' <summary>
    ''' Errors are swallowed for each process, so one child that has already exited does not stop
    ''' the others from being asked to close.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        For Each debugger As Process In _debugger
            Try

                If debugger IsNot Nothing Then
                    debugger.CloseMainWindow()
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    Private Sub ReloadToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        _loading = True
        Me.BrowserWebP.Reload()
    End Sub

    ''' <summary>
    ''' Each browser raises getIElectriChromiumHandler and receives, through the ByRef argument, the
    ''' object that serves its pages; the WebP browser gets a WebPPageHandler.
    ''' </summary>
    Private Sub BrowserWebP_getIElectriChromiumHandler(ByRef handler As Electrichromium.IElectriChromium) Handles BrowserWebP.getIElectriChromiumHandler
        handler = New WebPPageHandler
    End Sub

    Private Sub ScreenCapToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)

        ' The capture is written to test.png in the application directory, replacing any earlier
        ' file, and the bitmap is disposed afterwards to release its memory.
        Dim bmp As Bitmap = Me.BrowserWebP.getScreenCapture
        bmp.Save(My.Application.Info.DirectoryPath & "\test.png", System.Drawing.Imaging.ImageFormat.Png)
        bmp.Dispose()

    End Sub

    Private Sub BrowserTopUI_getIElectriChromiumHandler(ByRef handler As Electrichromium.IElectriChromium) Handles BrowserTopUI.getIElectriChromiumHandler
        handler = New TopUIHandler
    End Sub

    Private Sub DebuggerTopToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        _debugger.Add(System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\WebPAnalyzer.exe", Me.BrowserTopUI.DevToolsURL()))

    End Sub


    Sub DoNavigate(url As String)
        ' An empty or Nothing URL gives Len 0, so the call does nothing.
        If Len(url) Then
            ' Panel1 is made taller before doBrowserResizes runs, so every content browser is
            ' moved down and shortened to fit under it.
            Me.Panel1.Height = 191
            doBrowserResizes()
            Dim b() As Byte

            Me.BrowserWebP.Navigate(url)

            b = GetStreamAsByteArray(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("WebPAnalyzer.details.html"))

            My.Computer.FileSystem.WriteAllBytes(System.IO.Path.Combine(getScratchDirectory(), "details.html"), b, False)
            Me.BrowserDetails.Navigate("file:///" & System.IO.Path.Combine(getScratchDirectory(), "details.html"))


            ' Set last, so the next doLoadComplete call treats this navigation as the load it has
            ' been waiting for.
            Me._loading = True
        End If


    End Sub


    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        ' lastConversion of 0 means nothing is pending. Otherwise, once more than 5000 ms of
        ' TickCount have passed since it was set, it is reset to 0 so the tick fires only once,
        ' and the report is built.
        If Environment.TickCount - lastConversion > 5000 AndAlso lastConversion <> 0 Then
            lastConversion = 0
            doLoadComplete()
        End If
    End Sub

    Friend Sub doLoadComplete(Optional bError As Boolean = False)


        ' use boolean _loading to detect if we are loading

        'it's possible we could start loading, and then about 5 seconds later get ONE stray event from some other page that is loading
        'it may be tempting to assume that this page completed, but to really distinguish we have to make a new window 
        ' that doesn't display as-yet but is aimed at the URL we want, and then toggle which one we hit.

        ' we have to use the timer because the ABOUT: pages have virtually non-existent load/START events.

        Me.Timer1.Enabled = False
        ' bError forces the call to go ahead even when no load is pending. In that case only
        ' loadComplete() runs and no report is built.
        If Me._loading Or bError Then
            If Not gShowOriginalMode Then
                Me.Timer1.Enabled = False
                ' Cleared before any work, so a later timer tick or stray event finds _loading
                ' False and does nothing.
                Me._loading = False
                Me.BrowserTopUI.ExecuteJavaScript("loadComplete();")

                If bError = False Then

                    Dim totalOriginalFileSize As Integer = 0
                    Dim totalWebPFileSize As Integer = 0
                    Dim c As Integer = 0

                    Dim builder As System.Text.StringBuilder = New System.Text.StringBuilder
                    builder.Append("<table class='table table-bordered'>")
                    ' Assets come in savings order. Each one adds a header row, a row with the
                    ' file name and the three sizes, and the original and WebP images, with the
                    ' webp-mini.png picture between them.
                    For Each a As AssetInfo In gAssetManager.getAllAssets(AssetSortOrder.as_Savings)
                        builder.Append("<tr style='font-size:13pt;font-weight:bold;'>")
                        builder.Append("<td>Asset</th>")
                        builder.Append("<td text-align='center' align=center>Original Size</th>")

                        builder.Append("<td text-align='center' align=center>WebP Size</th>")

                        builder.Append("<td text-align='center' align=center>Savings</th>")

                        builder.Append("</tr>")

                        builder.Append("<tr style='background-color:black;color:white;font-size:10pt'>")
                        builder.Append("<td>")
                        ' Only the last path segment is shown, so "a/b/c.png" shows as "c.png". A
                        ' URL that ends in "/" leaves an empty name.
                        If InStr(a.originalURL, "/") Then
                            Dim parts() As String = Split(a.originalURL, "/")
                            builder.Append(System.Net.WebUtility.HtmlEncode(parts(UBound(parts))))
                        Else
                            builder.Append(System.Net.WebUtility.HtmlEncode(a.originalURL))
                        End If

                        builder.Append("</td>")
                        builder.Append("<td style='text-align:right'>" & FormatNumber(a.originalFileSize, 0) & "</td>")
                        builder.Append("<td style='text-align:right'>" & FormatNumber(a.webPFileSize, 0) & "</td>")
                        builder.Append("<td style='text-align:right'>" & FormatNumber(a.savings, 0) & "</td>")
                        c += 1

                        totalWebPFileSize += a.webPFileSize
                        totalOriginalFileSize += a.originalFileSize

                        builder.Append("</tr>")

                        builder.Append("<tr>")

                        builder.Append("<td colspan=4 style='text-align:center'><h4>Original</h4></td>")
                        builder.Append("</tr>")

                        builder.Append("<tr>")
                        builder.Append("<td colspan=4><img src='file:///" & System.Net.WebUtility.HtmlEncode(Replace(a.originalTempName, "\", "/")) & "'>")
                        builder.Append("</tr>")

                        builder.Append("<tr>")
                        builder.Append("<td colspan=4  style='text-align:center'><img src='app://webp-mini.png'></td>")
                        builder.Append("</tr>")

                        builder.Append("<tr>")
                        builder.Append("<td colspan=4><img src='file:///" & System.Net.WebUtility.HtmlEncode(Replace(a.webPFileName, "\", "/")) & "'>")
                        builder.Append("</tr>")

                        builder.Append("<tr>")
                        builder.Append("<td colspan=4><hr/></td>")
                        builder.Append("</tr>")

                    Next

                    builder.Append("</table>")

                    Dim s As String = builder.ToString

                    ' The finished table is passed as one double-quoted JavaScript string literal,
                    ' and JsStringEscape stops its quotes and markup from ending the literal or
                    ' the script early.
                    Me.BrowserDetails.ExecuteJavaScript("updateDetails(""" & JsStringEscape(s) & """);")

                    Dim totalSavings As Integer = 0

                    ' Math.Abs makes this the size of the difference in either direction. The red
                    ' "gained" message reports that same positive number.
                    totalSavings = Math.Abs(totalOriginalFileSize - totalWebPFileSize)

                    Dim percentSavings As Double = 0

                    Dim res As String = ""
                    Dim pctSaved As Integer = 0
                    Dim pctWebP As Integer = 0

                    ' If either total is zero, no percentage is worked out (which also avoids
                    ' dividing by zero) and results() is never called, so the top UI keeps its
                    ' last figures.
                    If totalOriginalFileSize <> 0 AndAlso totalWebPFileSize <> 0 Then
                        If totalWebPFileSize < totalOriginalFileSize Then
                            ' For example, original 200000 and WebP 150000 give (1 - 0.75) * 100 =
                            ' 25%. pctSaved then becomes 25 and pctWebP 75, so the two always sum
                            ' to 100. When WebP is larger, both stay 0.
                            percentSavings = ((1 - (totalWebPFileSize / totalOriginalFileSize)) * 100)
                            res = "<span class='result' style='color:black'>Last Result: WebP compressed <b>" & c & "</b> asset" & IIf(c = 1, "", "s") & ", and saved <b>" & _
                        FormatNumber(totalSavings, 0) & "</b> bytes.  The image paylod size was reduced by <b>" & _
                        FormatNumber(percentSavings, 2) & "%</b>. <i class='sw'>(switches: " & gRecentSwitches & ")</i></span>"

                            pctSaved = CInt(percentSavings)
                            pctWebP = 100 - pctSaved

                        ElseIf totalOriginalFileSize < totalWebPFileSize Then
                            ' Growth is measured against the original size: original 100000 and
                            ' WebP 120000 give (1.2 - 1) * 100 = 20%. pctSaved and pctWebP stay 0
                            ' here.
                            percentSavings = ((totalWebPFileSize / totalOriginalFileSize) - 1) * 100
                            res = "<span class='result' style='color:red'>Last Result: WebP compressed <b>" & c & "</b> assets, and gained <b>" & FormatNumber(totalSavings, 0) & "</b> bytes.  " & _
                            "The image paylod size was increased by <b>" & FormatNumber(percentSavings, 2) & "%</b>. <i class='sw'>(switches: " & gRecentSwitches & ")</i></span>"
                        ElseIf totalOriginalFileSize = totalWebPFileSize Then
                            res = "<span class='result' style='color:black'>Last Result: WebP did not save any bytes. (<i class='sw'>" & gRecentSwitches & "</i>)</span>"
                        End If

                        ' Reaches the top UI through getMainForm rather than Me. The numbers are
                        ' passed as plain literals and the message as an escaped string.
                        getMainForm.BrowserTopUI.ExecuteJavaScript("results(" & c & "," & totalWebPFileSize & "," & totalOriginalFileSize & "," & pctSaved & _
                                                                   "," & pctWebP & ",""" & JsStringEscape(res) & """);")
                    End If

                End If

            End If

        End If
    End Sub
    ''' <summary>
    ''' Makes text safe to place inside a single- or double-quoted JavaScript literal. Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private Shared Function JsStringEscape(value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each ch As Char In value
            Select Case ch
                Case "\"c : sb.Append("\\")
                Case """"c : sb.Append("\""")
                Case "'"c : sb.Append("\'")
                Case "<"c : sb.Append("\u003c")
                Case ">"c : sb.Append("\u003e")
                Case Else
                    Dim code As Integer = AscW(ch)
                    If code < 32 OrElse code = &H2028 OrElse code = &H2029 Then
                        sb.Append("\u" & code.ToString("x4"))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    Private Sub Item1ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles Item1ToolStripMenuItem.Click

        ' Opens an external web page in the system's default browser by shelling out through
        ' Process.Start.
        Process.Start("https://developers.google.com/speed/webp/?source=aldebex")

    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripMenuItem1.Click
        ' Asks the script in the top UI page to reload. What happens then is up to that page.
        Me.BrowserTopUI.ExecuteJavaScript("reloadPage();")
    End Sub

    Private Sub Item2ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles Item2ToolStripMenuItem.Click
        Process.Start("http://www.aldebex.com?source=webpanalyzer")
    End Sub

    Private Sub BrowserOriginalPage_getIElectriChromiumHandler(ByRef handler As Electrichromium.IElectriChromium) Handles BrowserOriginalPage.getIElectriChromiumHandler
        handler = New OriginalPageHostHandler
    End Sub


    Private Sub BrowserOriginalPage_HandleCreated(sender As Object, e As System.EventArgs) Handles BrowserOriginalPage.HandleCreated
        ' The original-page browser also gets a separate new OriginalPageHostHandler assigned
        ' directly to its host field once its window handle exists, on top of the one it gets from
        ' the event above.
        Me.BrowserOriginalPage._IElectriChromiumHost = New OriginalPageHostHandler
    End Sub

    ''' <summary>
    ''' Hides every content browser and sends it to the back, but leaves BrowserTopUI alone. Callers
    ''' then show and raise the browser they want.
    ''' </summary>
    Friend Sub hideAllBrowsers()

        Me.BrowserDetails.Visible = False
        Me.BrowserDetails.SendToBack()

        Me.BrowserSettings.Visible = False
        Me.BrowserSettings.SendToBack()

        Me.BrowserWebP.Visible = False
        Me.BrowserWebP.SendToBack()


        Me.BrowserOriginalPage.Visible = False
        Me.BrowserOriginalPage.SendToBack()


        Me.BrowserHomeUI.Visible = False
        Me.BrowserHomeUI.SendToBack()

        Me.BrowserAbout.Visible = False
        Me.BrowserAbout.SendToBack()
    End Sub

    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' In original-page mode the top UI, WebP browser and panel are collapsed to zero height
        ' and undocked, so only the original-page browser takes space.
        If gShowOriginalMode Then
            Me.BrowserTopUI.Height = 0
            Me.BrowserTopUI.Dock = DockStyle.None

            Me.BrowserWebP.Height = 0
            Me.BrowserWebP.Dock = DockStyle.None

            Me.Panel1.Visible = False
            Me.Panel1.Dock = DockStyle.None
            Me.Panel1.Height = 0
            Me.BrowserDetails.Height = 0
            Me.BrowserSettings.Height = 0

            Me.hideAllBrowsers()

            Me.BrowserOriginalPage.Visible = True
            Me.BrowserOriginalPage.BringToFront()
            Me.Timer1.Enabled = False

        Else

            Me.Panel1.Height = 121

            Me.BrowserTopUI.Navigate("app://ui-top.html")
            Me.BrowserWebP.Navigate("app://nopage.html")
            Me.BrowserDetails.Navigate("app://nopage.html")
            Me.BrowserOriginalPage.Navigate("app://nopage.html")
            Me.BrowserSettings.Navigate("app://settings.html")
            Me.BrowserHomeUI.Navigate("app://start.html")
            Me.BrowserAbout.Navigate("app://about.html")

            Me.BrowserHomeUI.BringToFront()

        End If

    End Sub


    Private Sub frmMain_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        If gShowOriginalMode Then
            Dim clientHeight As Integer = Me.ClientSize.Height
            Dim clientWidth As Integer = Me.ClientSize.Width
            Dim sz As Size = New Size(clientWidth, clientHeight)

            ' In original-page mode the original-page browser is shown at the form's full client
            ' size, and the start and about browsers are squeezed to zero height.
            Me.hideAllBrowsers()
            Me.BrowserOriginalPage.Visible = True
            Me.BrowserOriginalPage.Location = New Point(0, 0)
            Me.BrowserOriginalPage.Size = sz
            Me.BrowserHomeUI.Height = 0
            Me.BrowserAbout.Height = 0

        Else
            doBrowserResizes()
        End If

    End Sub

    ''' <summary>
    ''' All six content browsers share one rectangle under Panel1, and only their visibility and
    ''' z-order decide which one shows. For example, a client area 800 high with Panel1 191 high
    ''' gives each browser a height of 609, starting at Panel1.Bottom.
    ''' </summary>
    Private Sub doBrowserResizes()

        ' While the form is still hidden, Panel1 is set to 110 before the sizes are worked out.
        If Me.Visible = False Then
            Me.Panel1.Height = 110
        End If
        Dim clientHeight As Integer = Me.ClientSize.Height - Me.Panel1.Height
        Dim clientWidth As Integer = Me.ClientSize.Width
        Dim sz As Size = New Size(clientWidth, clientHeight)

        Me.BrowserHomeUI.Location = New Point(0, Me.Panel1.Bottom)
        Me.BrowserHomeUI.Size = sz

        Me.BrowserOriginalPage.Location = New Point(0, Me.Panel1.Bottom)
        Me.BrowserOriginalPage.Size = sz

        Me.BrowserWebP.Location = New Point(0, Me.Panel1.Bottom)
        Me.BrowserWebP.Size = sz

        Me.BrowserDetails.Location = New Point(0, Me.Panel1.Bottom)
        Me.BrowserDetails.Size = sz

        Me.BrowserSettings.Location = New Point(0, Me.Panel1.Bottom)
        Me.BrowserSettings.Size = sz

        Me.BrowserAbout.Location = New Point(0, Me.Panel1.Bottom)
        Me.BrowserAbout.Size = sz


    End Sub

    Private Sub BrowserHomeUI_getIElectriChromiumHandler(ByRef handler As Electrichromium.IElectriChromium) Handles BrowserHomeUI.getIElectriChromiumHandler
        handler = New HomeUIHandler

    End Sub

    Private Sub BrowserSettings_getIElectriChromiumHandler(ByRef handler As Electrichromium.IElectriChromium) Handles BrowserSettings.getIElectriChromiumHandler
        handler = New SettingsPageHandler
    End Sub

    Private Sub BrowserDetails_getIElectriChromiumHandler(ByRef handler As Electrichromium.IElectriChromium) Handles BrowserDetails.getIElectriChromiumHandler
        ' The details browser is given the same handler type as the settings page.
        handler = New SettingsPageHandler
    End Sub


    Private Sub BrowserAbout_getIElectriChromiumHandler(ByRef handler As Electrichromium.IElectriChromium) Handles BrowserAbout.getIElectriChromiumHandler
        handler = New AboutPageHandler
    End Sub
End Class

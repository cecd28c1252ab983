Namespace My
    ' What Visual Studio keeps in My Project: the main form, the options and the start-up.
    Partial Friend Class MyApplication

        Public Sub New()
            MyBase.New(ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutdownStyle = ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.WebPAnalyzer.frmMain
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            TEMP_ASSET_FOLDER = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WebPAnalyzer")
            System.IO.Directory.CreateDirectory(TEMP_ASSET_FOLDER)
            clearTempFiles()

            gAssetManager = New AssetManager

            ' Another instance starts this one with "-showurl=URL" or with the bare URL of a page
            ' to show on its own (the original page or a DevTools window).
            If e.CommandLine.Count > 0 Then
                gShowOriginalMode = True
                gShowOriginalURL = e.CommandLine(0)
                If gShowOriginalURL.StartsWith("-showurl=") Then
                    gShowOriginalURL = gShowOriginalURL.Substring("-showurl=".Length)
                End If
            End If
        End Sub

    End Class
End Namespace

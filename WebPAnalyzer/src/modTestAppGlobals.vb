Imports System.IO
''' <summary>
''' Shared helpers and globals: main form lookup, resource and stream reading, the scratch folder
''' and its cleanup, and the browser settings and stylesheet that the handlers use.
''' </summary>
Module modTestAppGlobals
    Public lastConversion As Integer = 0
    Public gRecentSwitches As String = ""

    ''' <summary>
    ''' Scratch folder returned by getScratchDirectory and scanned by clearTempFiles; it has to be
    ''' set before either is used.
    ''' </summary>
    Public TEMP_ASSET_FOLDER As String = ""
    Public Function GetStreamAsByteArray(stream As Stream) As Byte()

        ' Needs a stream whose Length can be read; a length above Int32.MaxValue makes
        ' Convert.ToInt32 throw OverflowException.
        Dim streamLength As Integer = Convert.ToInt32(stream.Length)

        ' Read the file into a byte array
        Dim fileData As Byte() = New BinaryReader(stream).ReadBytes(streamLength)
        ' The stream is closed here, so callers must not use it afterwards; reading starts at the
        ' current position, so a stream not at its start yields fewer bytes.
        stream.Close()
        Return fileData

    End Function


    Public Function getScratchDirectory() As String
        Return TEMP_ASSET_FOLDER

    End Function

    Public Function EncodeTo64(toEncode As String) As String
        ' ASCII encoding turns any non-ASCII character into '?', so text passed here should be
        ' plain ASCII even though the data URL declares utf-8.
        Dim toEncodeAsBytes As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(toEncode)
        Return Convert.ToBase64String(toEncodeAsBytes)
    End Function

    Public Function readTextResource(resName As String) As String
        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        ' Names are prefixed with "WebPAnalyzer.", so readTextResource("x.html") reads
        ' "WebPAnalyzer.x.html"; a missing resource returns Nothing and the StreamReader
        ' constructor throws.
        Using sr As New StreamReader(assembly.GetManifestResourceStream("WebPAnalyzer." & resName))
            Return sr.ReadToEnd()
        End Using
    End Function

    Public Function getMainForm() As frmMain
        ' Returns Nothing when frmMain is not open; the Form is converted to frmMain implicitly.
        Return My.Application.OpenForms("frmMain")
    End Function

    Public gAssetManager As AssetManager = Nothing

    Public gShowOriginalMode As Boolean = False
    Public gShowOriginalURL As String = ""
    ''' <summary>
    ''' Shared user stylesheet that blocks image and link dragging and text selection and sets the
    ''' default cursor; it is used by getDefaultCEFSettings and directly by HomeUIHandler and
    ''' OriginalPageHostHandler.
    ''' </summary>
    Public Function GetUserStyles() As String
        Return "img {-webkit-user-drag: none;} a {-webkit-user-drag: none;} body {-webkit-user-select: none; -webkit-user-drag: none; cursor: default} "
    End Function

    ''' <summary>
    ''' Default settings used by HomeUIHandler and SettingsPageHandler; OriginalPageHostHandler and
    ''' TopUIHandler copy these flags inline, so edits here are not seen there.
    ''' </summary>
    Public Function getDefaultCEFSettings() As Xilium.CefGlue.CefBrowserSettings
        Dim rv As New Xilium.CefGlue.CefBrowserSettings

        rv.PageCache = Xilium.CefGlue.CefState.Disabled
        rv.AuthorAndUserStyles = Xilium.CefGlue.CefState.Enabled
        rv.ApplicationCache = Xilium.CefGlue.CefState.Enabled
        rv.WebSecurity = Xilium.CefGlue.CefState.Enabled
        rv.UniversalAccessFromFileUrls = Xilium.CefGlue.CefState.Disabled
        rv.FileAccessFromFileUrls = Xilium.CefGlue.CefState.Disabled
        rv.Java = Xilium.CefGlue.CefState.Disabled
        rv.RemoteFonts = Xilium.CefGlue.CefState.Enabled
        rv.TextAreaResize = Xilium.CefGlue.CefState.Disabled
        rv.WebGL = Xilium.CefGlue.CefState.Enabled
        rv.Plugins = Xilium.CefGlue.CefState.Enabled
        rv.UserStyleSheetLocation = "data:text/css;charset=utf-8;base64," + modTestAppGlobals.EncodeTo64(modTestAppGlobals.GetUserStyles())


        Return rv
    End Function

    Public Sub clearTempFiles()


        ' Any failure, such as a locked file, ends the cleanup silently and leaves the remaining
        ' files and patterns untouched.
        Try
            ' Only top-level .webp, .png and .jpg files are removed, permanently rather than to
            ' the Recycle Bin; other files and subfolders are left.
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(modTestAppGlobals.getScratchDirectory(), Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.webp")
                My.Computer.FileSystem.DeleteFile(foundFile, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            Next
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(modTestAppGlobals.getScratchDirectory(), Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.png")
                My.Computer.FileSystem.DeleteFile(foundFile, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            Next
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(modTestAppGlobals.getScratchDirectory(), Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.jpg")
                My.Computer.FileSystem.DeleteFile(foundFile, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            Next


        Catch ex As Exception

        End Try

    End Sub

End Module

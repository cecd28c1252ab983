''' <summary>
''' Holds one shared runtime wrapper and a dictionary of browser controls keyed by browser
''' identifier, and routes browser callbacks to the matching control for main-frame events only.
''' addControl registers a control, the dispatch methods look it up, and RemoveControl shuts the
''' runtime down once the dictionary is empty, which relies on initRuntime having set the wrapper
''' first.
''' </summary>
Module modGlobals

  Public gbRuntimeInitialized As Boolean = False
  Public gCefRuntimeWrapper As PlumRuntimeWrapper = Nothing

  Public gActiveControls As New Dictionary(Of Integer, PlumBrowser)

  Public Sub initRuntime()
    If gbRuntimeInitialized = False Then
      Try
        ' If the constructor throws, the flag stays False, so a later call tries again.
        gCefRuntimeWrapper = New PlumRuntimeWrapper()
        gbRuntimeInitialized = True
      Catch ex As Exception

        gbRuntimeInitialized = False
      End Try
    End If
  End Sub

  Public Function EncodeTo64(ByVal toEncode As String) As String
    ' Characters outside ASCII become '?' before encoding; for example "Hi" gives bytes 72 and 105
    ' and then "SGk=".
    Dim toEncodeAsBytes As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(toEncode)
    Return System.Convert.ToBase64String(toEncodeAsBytes)
  End Function

  Public Sub RemoveControl(ByVal browserIdentifier As Integer)
    If gActiveControls.ContainsKey(browserIdentifier) Then
      gActiveControls.Remove(browserIdentifier)
    End If
    ' Shutdown also runs when an unregistered identifier is removed while the dictionary is
    ' already empty.
    If gActiveControls.Count = 0 Then
      If Debugger.IsAttached = False Then gCefRuntimeWrapper.Shutdown()
    End If

  End Sub

  Public Sub addControl(ByVal browser As Xilium.CefGlue.CefBrowser, ByVal ctl As PlumBrowser)
    ' Dictionary.Add throws if the identifier is already registered.
    gActiveControls.Add(browser.Identifier, ctl)
  End Sub

  Public Sub dispatchV8ContextReleased(ByVal browser As Xilium.CefGlue.CefBrowser,
                            ByVal frame As Xilium.CefGlue.CefFrame,
                            ByVal context As Xilium.CefGlue.CefV8Context)
    If gActiveControls.ContainsKey(browser.Identifier) Then
      ' V8 contexts of subframes are ignored.
      If frame.IsMain Then
        Dim V8Callback As IV8ContextMessage = gActiveControls(browser.Identifier)
        V8Callback.V8Released(browser, frame, context)
      End If
    End If
  End Sub

  Public Function dispatchBeforeNavigation(ByVal browser As Xilium.CefGlue.CefBrowser,
                            ByVal frame As Xilium.CefGlue.CefFrame,
                            ByVal request As Xilium.CefGlue.CefRequest,
                            ByVal navigationType As Xilium.CefGlue.CefNavigationType,
                            ByVal isRedirect As Boolean) As Boolean
    If gActiveControls.ContainsKey(browser.Identifier) Then
      If frame.IsMain Then
        Dim callBack As IBeforeNavigateMessage = gActiveControls(browser.Identifier)
        Return callBack.OnBeforeNavigation(browser, frame, request, navigationType, isRedirect)
      End If
    End If
    ' Unknown browsers and non-main frames get False.
    Return False
  End Function

  Public Sub dispatchV8ContextCreated(ByVal browser As Xilium.CefGlue.CefBrowser,
                            ByVal frame As Xilium.CefGlue.CefFrame,
                            ByVal context As Xilium.CefGlue.CefV8Context)

    If gActiveControls.ContainsKey(browser.Identifier) Then
      If frame.IsMain Then
        Dim V8Callback As IV8ContextMessage = gActiveControls(browser.Identifier)
        V8Callback.V8Create(browser, frame, context)
      End If
    End If
  End Sub

  Public Function GetStreamAsByteArray(ByVal stream As System.IO.Stream) As Byte()
    ' The Length is converted to Integer, so a stream longer than Integer.MaxValue throws, and the
    ' stream must support Length.
    Dim length As Integer = System.Convert.ToInt32(stream.Length)
    Dim bytes As Byte() = New System.IO.BinaryReader(stream).ReadBytes(length)
    ' The stream is closed here, so the caller cannot use it afterwards.
    stream.Close()
    Return bytes
  End Function
End Module

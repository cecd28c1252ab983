Imports System.Runtime.InteropServices

Module modGraphicTools


  ''' <summary>
  ''' Win32 block copy between two device contexts, used to copy the control's on-screen pixels.
  ''' </summary>
  <DllImport("gdi32.dll")>
  Private Function BitBlt(
          ByVal hdc As IntPtr,
          ByVal nXDest As Integer,
          ByVal nYDest As Integer,
          ByVal nWidth As Integer,
          ByVal nHeight As Integer,
          ByVal hdcSrc As IntPtr,
          ByVal nXSrc As Integer,
          ByVal nYSrc As Integer,
          ByVal dwRop As TernaryRasterOperations
      ) As Boolean

  End Function

  ''' <summary>
  ''' Raster codes passed as dwRop to BitBlt; getCapture uses only SRCCOPY.
  ''' </summary>
  Public Enum TernaryRasterOperations As UInteger
    ''' <summary>dest = source</summary>
    SRCCOPY = &HCC0020
    ''' <summary>dest = source OR dest</summary>
    SRCPAINT = &HEE0086
    ''' <summary>dest = source AND dest</summary>
    SRCAND = &H8800C6
    ''' <summary>dest = source XOR dest</summary>
    SRCINVERT = &H660046
    ''' <summary>dest = source AND (NOT dest)</summary>
    SRCERASE = &H440328
    ''' <summary>dest = (NOT source)</summary>
    NOTSRCCOPY = &H330008
    ''' <summary>dest = (NOT src) AND (NOT dest)</summary>
    NOTSRCERASE = &H1100A6
    ''' <summary>dest = (source AND pattern)</summary>
    MERGECOPY = &HC000CA
    ''' <summary>dest = (NOT source) OR dest</summary>
    MERGEPAINT = &HBB0226
    ''' <summary>dest = pattern</summary>
    PATCOPY = &HF00021
    ''' <summary>dest = DPSnoo</summary>
    PATPAINT = &HFB0A09
    ''' <summary>dest = pattern XOR dest</summary>
    PATINVERT = &H5A0049
    ''' <summary>dest = (NOT dest)</summary>
    DSTINVERT = &H550009
    ''' <summary>dest = BLACK</summary>
    BLACKNESS = &H42
    ''' <summary>dest = WHITE</summary>
    WHITENESS = &HFF0062

    ''' <summary>
    ''' Capture window contents to device independent bitmap (DIB) even if it
    ''' comes from device-dependent bitmap (DDB) format. Only layered windows
    ''' or top down windows are copied. If a window has a rotational transform,
    ''' it is reset and restored before capturing it.
    ''' </summary>
    CAPTUREBLT = &H40000000
  End Enum

  ''' <summary>
  ''' Returns Nothing for a control with zero width or height; otherwise the caller owns the
  ''' returned Bitmap.
  ''' </summary>
  Public Function getCapture(ByVal web_view As Control, Optional ByVal saveAsThumbNail As Boolean = False) As Bitmap
    If (web_view.Width > 0 AndAlso web_view.Height > 0) Then

      Dim captureTo As Bitmap
      Dim sourceGraphics As Graphics

      Dim deviceWidth As Integer = web_view.Width
      Dim deviceHeight As Integer = web_view.Height

      Dim destinationDc, sourceDc As IntPtr


      sourceGraphics = web_view.CreateGraphics()


      ' Built from the control's Graphics so the bitmap takes the screen resolution.
      captureTo = New Bitmap(deviceWidth, deviceHeight, sourceGraphics)
      Dim destinationG As Graphics = Graphics.FromImage(captureTo)
      destinationG.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
      destinationG.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      destinationG.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic


      ' A Graphics cannot be drawn to while its HDC is held, so both handles are released, and both
      ' Graphics disposed, before the bitmap is returned.
      sourceDc = sourceGraphics.GetHdc()
      destinationDc = destinationG.GetHdc()
      ' Copies only the client area into the top-left of a bitmap sized to the whole control; a
      ' 300x200 control with a 2-pixel border copies 296x196 and leaves the rest blank. Pixels
      ' come from the window's screen DC, so only what is visible is captured.
      BitBlt(destinationDc, 0, 0, web_view.ClientRectangle.Width, web_view.ClientRectangle.Height, sourceDc, 0, 0, TernaryRasterOperations.SRCCOPY)


      sourceGraphics.ReleaseHdc(sourceDc)
      sourceGraphics.Dispose()


      destinationG.ReleaseHdc(destinationDc)
      destinationG.Dispose()


      Return captureTo
    End If
    Return Nothing
  End Function
End Module

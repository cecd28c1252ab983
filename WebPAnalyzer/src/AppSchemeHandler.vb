Imports Xilium.CefGlue

''' <summary>
''' Serves app://NAME from the embedded resource "WebPAnalyzer.NAME", with the MIME type of its
''' extension, and 404 where there is no such resource. Made with data, it serves that instead.
''' </summary>
Public Class AppSchemeHandler
    Inherits CefResourceHandler

    ''' <summary>
    ''' Nothing until ProcessRequest finds a resource, unless the data constructor set it.
    ''' </summary>
    Private _data As Byte()
    Private _mimeType As String
    Private _position As Integer = 0

    Public Sub New()
    End Sub

    ''' <summary>
    ''' WebPPageHandler uses this to serve converted bytes as "image/webp" without any lookup.
    ''' </summary>
    Public Sub New(data As Byte(), mimeType As String)
        _data = data
        _mimeType = mimeType
    End Sub

    Protected Overrides Function ProcessRequest(request As CefRequest, callback As CefCallback) As Boolean
        If _data Is Nothing Then
            Dim name As String = request.Url.Substring("app://".Length).Split("?"c, "#"c)(0).TrimEnd("/"c)
            Dim stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("WebPAnalyzer." & name)
            If stream IsNot Nothing Then
                _data = GetStreamAsByteArray(stream)
            End If
            ' The MIME type comes from the name even when no resource was found.
            _mimeType = System.Web.MimeMapping.GetMimeMapping(name)
        End If
        callback.Continue()
        Return True
    End Function

    Protected Overrides Sub GetResponseHeaders(response As CefResponse, ByRef responseLength As Long, ByRef redirectUrl As String)
        ' A missing resource gets an empty body, so ReadResponse reads 0 bytes and ends at once.
        If _data Is Nothing Then
            response.Status = 404
            response.StatusText = "Not Found"
            _data = New Byte() {}
        Else
            response.Status = 200
            response.StatusText = "OK"
        End If
        response.MimeType = _mimeType
        responseLength = _data.Length
    End Sub

    Protected Overrides Function ReadResponse(response As System.IO.Stream, bytesToRead As Integer, ByRef bytesRead As Integer, callback As CefCallback) As Boolean
        ' Same stepping as ServedPage: the reads advance _position, and the first 0-byte read
        ' returns False.
        bytesRead = Math.Min(bytesToRead, _data.Length - _position)
        response.Write(_data, _position, bytesRead)
        _position += bytesRead
        Return bytesRead > 0
    End Function
End Class

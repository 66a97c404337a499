' Defines the IDispatch-only COM contract that ComHttpClient implements, so scripting clients bind
' to its members by name at run time. Every call blocks until it finishes, and failures surface as
' COM errors.
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("F9C5A65E-0D2E-4E05-9A35-2E6D2A6E2B41")>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IHttpClient

    'Execute requests
    Function GetURL(ByVal url As String) As String
    Function PostJson(ByVal url As String, ByVal json As String) As String
    Function PostXml(ByVal url As String, ByVal xml As String) As String

    'Download
    Sub DownloadFile(ByVal url As String, ByVal localPath As String)

    'Configure headers and timeout
    Sub SetHeader(ByVal name As String, ByVal value As String)
    Sub ClearHeaders()
    ''' <summary>
    ''' Setting a value rebuilds the client, and a value of zero or less is rejected.
    ''' </summary>
    Property TimeoutSeconds As Integer

    'Configure or remove an HTTP proxy for subsequent requests
    Sub SetProxy(ByVal host As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
    Sub ClearProxy()

End Interface

' Stand-in for the maker's eZeeNextGen.Core, which no registry serves: only the members that
' src/Syncer/clsIRD_Nepal.vb calls. The bill API's settings come from the host program's
' appSettings (IRDNepalURL, IRDNepalUserName, IRDNepalPassword).
Imports System.Configuration
Imports System.Net

Namespace eZeeNextGen.Core
    Public Class Parameter
        Public Shared ReadOnly Property _Object As New Parameter

        Public Property _IRDNepalURL As String = ConfigurationManager.AppSettings("IRDNepalURL")
        Public Property _IRDNepalUserName As String = ConfigurationManager.AppSettings("IRDNepalUserName")
        Public Property _IRDNepalPassword As String = ConfigurationManager.AppSettings("IRDNepalPassword")
    End Class

    Public Class NGWebClient
        ''' <summary>
        ''' POSTs strBody with that content type and those headers, and returns the answer's body.
        ''' </summary>
        Public Function ExecuteHttpPost(ByVal strUrl As String, ByVal strBody As String, ByVal dicHeaders As Dictionary(Of String, String), ByVal strContentType As String) As String
            Using wc As New WebClient
                wc.Encoding = Text.Encoding.UTF8
                For Each kv As KeyValuePair(Of String, String) In dicHeaders
                    wc.Headers(kv.Key) = kv.Value
                Next
                wc.Headers(HttpRequestHeader.ContentType) = strContentType
                Return wc.UploadString(strUrl, "POST", strBody)
            End Using
        End Function
    End Class
End Namespace

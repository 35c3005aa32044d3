Imports System.Net


''' <summary>
''' Reads the vendor's version information, lines "ToolsVersion=..." and "SEVersion=...", from the
''' URL in the settings (VersionInfoURL, http or file).
''' </summary>
Friend Class InternetHelper

    ''' <summary>
    ''' True when the vendor offers a tools version above the setup version or a Solid Edge version
    ''' above the running one; False when the information can't be read.
    ''' </summary>
    Public Shared Function NewVersionAvailable(ByVal SetupVersion As Version, ByVal SEVersion As Integer, ByRef ToolsVersion As String, ByRef NewSeVersion As String) As Boolean
        Try
            Dim info As Dictionary(Of String, String)
            Using client As New WebClient
                info = ParseKeyValues(client.DownloadString(m_AddinTools.VersionInfoURL).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
            End Using
            ToolsVersion = info("ToolsVersion")
            NewSeVersion = info("SEVersion")
            Return New Version(ToolsVersion) > SetupVersion OrElse CInt(NewSeVersion) > SEVersion
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

Imports VALRETIATools_Licenses


''' <summary>
''' The add-in's tools by key, with the settings read from ToolsAddinSettings.xml and the licence
''' state that InitCommands finds.
''' </summary>
Friend Class cAddinTools
    Inherits SortedList(Of Integer, cAddinTool)

    Public RibbonTabName As String
    Public TestMode As Boolean
    Public AutoUpdatePrefs As Boolean
    Public HideNewVersionMessage As Boolean
    Public LicenseWarnThreshold As Integer
    Public UseHTMLHelp As Boolean
    Public VersionInfoURL As String
    Public SEVersion As Integer
    Public ToolLicenseMode As eLicenseForm
    Public LicenseDaysLeft As Integer
    Public LicenseCount As Integer
    Public NeedsAnyLicense As Boolean
    Public LicenseErrorText As String = ""
    Public LicenseWarningShown As Boolean

    Public Sub New(ByVal SettingsFile As String)
        Dim settings As XElement = XElement.Load(SettingsFile)
        RibbonTabName = settings.<RibbonTabName>.Value
        TestMode = CBool(settings.<TestMode>.Value)
        AutoUpdatePrefs = CBool(settings.<AutoUpdatePrefs>.Value)
        HideNewVersionMessage = CBool(settings.<HideNewVersionMessage>.Value)
        LicenseWarnThreshold = CInt(settings.<LicenseWarnThreshold>.Value)
        UseHTMLHelp = CBool(settings.<UseHTMLHelp>.Value)
        VersionInfoURL = settings.<VersionInfoURL>.Value
        For Each tool As XElement In settings.<Tool>
            Add(CInt(tool.@Key), New cAddinTool With {.ProgId = tool.@ProgId, .Enabled = CBool(tool.@Enabled)})
        Next
    End Sub

    ''' <summary>The version of the installed setup, Nothing when none is recorded.</summary>
    Public ReadOnly Property SetupVersion As Version
        Get
            Return VALRETIAAddin.GetSetupVersion()
        End Get
    End Property

    ''' <summary>
    ''' A hash over the initialised tools' keys, command ids and texts: the same at each start while
    ''' the commands stay, new at each start when forced.
    ''' </summary>
    Public Function GetToolsHashCode(ByVal ForceNew As Boolean) As Integer
        Dim hash As Long = 17
        For Each entry As KeyValuePair(Of Integer, cAddinTool) In Me
            If entry.Value.IsInitalised Then
                For Each command As Object In entry.Value.Commands
                    For Each c As Char In entry.Key * 100 + command.Key & command.Value.Text
                        hash = (hash * 31 + AscW(c)) Mod Integer.MaxValue
                    Next
                Next
            End If
        Next
        If ForceNew Then hash = (hash + Date.Now.Ticks) Mod Integer.MaxValue
        Return CInt(hash)
    End Function

    ''' <summary>The NLS text for the key, else the default; \(0), \(1) take the args, \n is a line break.</summary>
    Public Function GetNlsWithDefault(ByVal NLS As Dictionary(Of String, String), ByVal Key As String, ByVal DefaultText As String, ByVal ParamArray Args() As String) As String
        Dim text As String = DefaultText
        If NLS IsNot Nothing AndAlso NLS.ContainsKey(Key) Then text = NLS(Key)
        For index As Integer = 0 To Args.Length - 1
            text = text.Replace("\(" & index & ")", Args(index))
        Next
        Return text.Replace("\n", vbCrLf)
    End Function
End Class

''' <summary>A tool of the add-in: its settings, the tool object, its commands and licence.</summary>
Friend Class cAddinTool
    Public ProgId As String
    Public Enabled As Boolean
    Public IsInitalised As Boolean
    Public IsLicensed As Boolean
    Public Tool As Object
    ''' <summary>The tool's commands by their id.</summary>
    Public Commands As Object

    ''' <summary>The command's group, "group:commandIndex:groupIndex".</summary>
    Public ReadOnly Property Groups(ByVal CommandID As Integer) As String
        Get
            Return Commands(CommandID).Group
        End Get
    End Property
End Class

Imports System.IO
Imports System.Reflection
Imports SolidEdgeFramework_VALRETIA
Imports VALRETIATools_Licenses


''' <summary>
''' The add-in's globals and the functions that reach its tools. InitCommands creates the tools
''' named in ToolsAddinSettings.xml and asks the licence component about each. An add-in command id
''' is the tool's key * 100 + the tool's own command id, so 1201 is command 1 of tool 12.
''' </summary>
Module AddinCommands
    ''' <summary>
    ''' Tools by key, filled by InitCommands. Every command function splits a command id with
    ''' CommandID \ 100 and looks the tool up here, so InitCommands must run before any of them.
    ''' </summary>
    Friend m_AddinTools As cAddinTools
    Friend m_Environments As EnvironmentInfos
    ''' <summary>
    ''' Replaced by each GenerateEnvironmentCommands call, so it holds only the texts of the
    ''' environment generated last, indexed like that environment's CommandIds.
    ''' </summary>
    Friend m_CommandText() As String
    Friend m_UseHTMLHelp As Boolean
    Friend m_ReleasenotesHelpFile As String = ""
    Friend m_NLS As Dictionary(Of String, String)
    Private logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(AddinCommands))
    ''' <summary>
    ''' The folder of the running assembly; the NLS file, the settings file and the Docs folder are
    ''' all resolved against it.
    ''' </summary>
    Private ReadOnly AddinFolder As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)

    ''' <summary>
    ''' Order matters: the NLS texts and settings first, then each enabled tool in ascending key
    ''' order, then the environments, which need the tools' state.
    ''' </summary>
    Friend Sub InitCommands(ByVal Version As Integer, ByVal application As Application, ByVal addinEx As ISEAddInEx)
        ' File.ReadAllLines throws when the NLS file is missing, which ends InitCommands before
        ' any tool is created.
        m_NLS = ParseKeyValues(File.ReadAllLines(Path.Combine(AddinFolder, "ToolsAddinNLS.txt")))
        m_AddinTools = New cAddinTools(Path.Combine(AddinFolder, "ToolsAddinSettings.xml"))
        m_AddinTools.SEVersion = Version
        m_UseHTMLHelp = m_AddinTools.UseHTMLHelp
        m_ReleasenotesHelpFile = GetReleaseNotesHelp(Path.Combine(AddinFolder, "Docs"), m_AddinTools.SetupVersion, Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName)
        For Each entry As cAddinTool In m_AddinTools.Values
            ' A disabled tool is neither created nor licence-checked, so IsLicensed stays False
            ' and ReadyTool refuses all its commands.
            If Not entry.Enabled Then Continue For
            Try
                ' Tool is set before Initialize runs, so when Initialize or Commands throws, the
                ' object stays in the entry but IsInitalised stays False.
                entry.Tool = CreateObject(entry.ProgId)
                entry.Tool.Initialize()
                entry.Commands = entry.Tool.Commands
                entry.IsInitalised = True
                logger.InfoFormat("Tool {0} initialised with {1} command(s)", entry.ProgId, entry.Commands.Count)
            Catch ex As Exception
                logger.ErrorFormat("Tool {0} not initialised: {1}", entry.ProgId, ex.Message)
            End Try
            ' The licence is checked even for a tool that failed to initialise. The shared licence
            ' fields are reused for each tool, so after the loop they hold only the last enabled
            ' tool's check.
            m_AddinTools.NeedsAnyLicense = True
            m_AddinTools.ToolLicenseMode = LicenseCheck.CheckLicense(entry.ProgId, m_AddinTools.LicenseDaysLeft, m_AddinTools.LicenseCount, m_AddinTools.LicenseErrorText)
            ' A trial or company licence counts only while days are left.
            entry.IsLicensed = m_AddinTools.ToolLicenseMode = eLicenseForm.Normal OrElse (m_AddinTools.ToolLicenseMode <> eLicenseForm.Invalid AndAlso m_AddinTools.LicenseDaysLeft > 0)
            ' For example, Normal is licensed whatever the days, Invalid never is, and any other
            ' mode with LicenseDaysLeft 0 is not licensed.
            If Not entry.IsLicensed Then logger.WarnFormat("Tool {0} is not licensed ({1}): {2}", entry.ProgId, m_AddinTools.ToolLicenseMode, m_AddinTools.LicenseErrorText)
        Next
        ' Builds a new EnvironmentInfos from the host that was passed in and stores it in
        ' m_Environments; SetupEnvironments then runs on that new set.
        GetMyEnvironments(m_Environments, application)
        m_Environments.SetupEnvironments()
    End Sub

    ''' <summary>
    ''' Only entries with a tool object are terminated. This includes tools whose Initialize failed.
    ''' Entries stay in m_AddinTools with their settings and IsLicensed.
    ''' </summary>
    Friend Sub TerminateCommands()
        For Each entry As cAddinTool In m_AddinTools.Values
            If entry.Tool IsNot Nothing Then
                entry.Tool.Terminate()
                entry.Tool = Nothing
                entry.IsInitalised = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the environment's command lists from its groups, in group and command order. False
    ''' when the environment is unknown.
    ''' </summary>
    Friend Function GenerateEnvironmentCommands(ByVal EnvCATID As String) As Boolean
        If Not m_Environments.ContainsKey(EnvCATID) Then Return False
        With m_Environments.Item(EnvCATID)
            ' The total over all groups. With no commands it is 0, and each New T(-1) {} below is
            ' an empty array, not an error.
            .CommandCount = .Groups.Values.Sum(Function(group) group.Commands.Count)
            .CommandIds = New Integer(.CommandCount - 1) {}
            .SECommandIds = New Integer(.CommandCount - 1) {}
            .GroupNames = New String(.CommandCount - 1) {}
            .CommandIcons = New String(.CommandCount - 1) {}
            .CommandStyles = New Integer(.CommandCount - 1) {}
            .CommandHelpFile = New String(.CommandCount - 1) {}
            .CommandHelpIndex = New Integer(.CommandCount - 1) {}
            ' Only sized here; nothing in this method fills it.
            .Buttons = New CommandBarButton(.CommandCount - 1) {}
            m_CommandText = New String(.CommandCount - 1) {}
            Dim index As Integer = 0
            For Each group As cGroupInfo In .Groups.Values
                For Each CommandID As Integer In group.Commands.Values
                    ' Command 1201 is Commands(1) of tool 12. The tool's key must be in
                    ' m_AddinTools and its Commands must be filled, that is, the tool must be
                    ' initialised.
                    Dim command As Object = m_AddinTools(CommandID \ 100).Commands(CommandID Mod 100)
                    .CommandIds(index) = CommandID
                    ' SetAddInInfo replaces the add-in's id with the host's.
                    .SECommandIds(index) = CommandID
                    .GroupNames(index) = group.Name
                    m_CommandText(index) = command.Text
                    .CommandIcons(index) = command.Icon
                    .CommandStyles(index) = command.Style
                    .CommandHelpFile(index) = command.HelpFile
                    .CommandHelpIndex(index) = command.HelpIndex
                    ' One index runs across all groups, so every array stays parallel in group-key
                    ' order, then command-index order.
                    index += 1
                Next
            Next
        End With
        Return True
    End Function

    ''' <summary>
    ''' Runs the command only when ReadyTool accepts its tool; otherwise it returns without notice.
    ''' A tool's exception is logged and not passed on to the host.
    ''' </summary>
    Friend Sub CallToolCommand(ByVal CommandID As Integer, ByVal Document As Object)
        Dim entry As cAddinTool = ReadyTool(CommandID)
        If entry Is Nothing Then Return
        Try
            ' The tool sees only its own id: 1201 Mod 100 = 1.
            entry.Tool.RunCommand(CommandID Mod 100, Document)
        Catch ex As Exception
            logger.ErrorFormat("Command {0} failed: {1}", CommandID, ex)
        End Try
    End Sub

    ''' <summary>The command's flags: 0 enabled, 1 disabled, 2 checked. Disabled without a ready tool.</summary>
    Friend Function UpdateToolCommand(ByVal CommandID As Integer) As Integer
        Dim entry As cAddinTool = ReadyTool(CommandID)
        If entry Is Nothing Then Return 1
        ' The tool's state is returned unchanged, so it must use the same 0, 1, 2 flags.
        Return entry.Tool.GetCommandState(CommandID Mod 100)
    End Function

    Friend Function GetCommandUpdateText(ByVal CommandID As Integer) As String
        Dim entry As cAddinTool = ReadyTool(CommandID)
        If entry Is Nothing Then Return ""
        Return entry.Tool.GetCommandUpdateText(CommandID Mod 100)
    End Function

    Friend Function GetHelpURL(ByVal CommandID As Integer) As String
        Dim entry As cAddinTool = ReadyTool(CommandID)
        If entry Is Nothing Then Return ""
        Return entry.Tool.GetHelpURL(CommandID Mod 100)
    End Function

    ''' <summary>The environments that the host reports, by default those of a new host application.</summary>
    Friend Sub GetMyEnvironments(ByRef EnvInfos As EnvironmentInfos, Optional ByVal application As Object = Nothing)
        ' With no application given, a new host application is created only to read its
        ' environments.
        If application Is Nothing Then application = CreateObject("SolidEdge.Application")
        ' ByRef, so the caller's variable is replaced by this new, empty set before it is filled.
        EnvInfos = New EnvironmentInfos
        For Each env As Object In application.Environments
            EnvInfos.AddEnvironment(env.Name, env.CATID)
        Next
    End Sub

    ''' <summary>The release notes "ReleaseNotes_Major.Minor_language.chm" in the folder, or "" when there are none.</summary>
    Friend Function GetReleaseNotesHelp(ByVal DocsFolder As String, ByVal SetupVersion As Version, ByVal Language As String) As String
        If SetupVersion Is Nothing Then Return ""
        ' For setup version 2.5 and language "en", this is Docs\ReleaseNotes_2.5_en.chm; build and
        ' revision are ignored.
        Dim helpFile As String = Path.Combine(DocsFolder, String.Format("ReleaseNotes_{0}.{1}_{2}.chm", SetupVersion.Major, SetupVersion.Minor, Language))
        If File.Exists(helpFile) Then Return helpFile
        Return ""
    End Function

    ''' <summary>The "key=value" lines as a dictionary; other lines are left out.</summary>
    Friend Function ParseKeyValues(ByVal Lines As IEnumerable(Of String)) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        For Each line As String In Lines
            ' Splits at the first "=": "a = b=c" gives key "a" and value "b=c". A later duplicate
            ' key overwrites the earlier one, and "=x" gives key "".
            If line.Contains("=") Then values(line.Substring(0, line.IndexOf("="c)).Trim) = line.Substring(line.IndexOf("="c) + 1).Trim
        Next
        Return values
    End Function

    ''' <summary>The tool entry of a command whose tool is initialised and licensed, else Nothing.</summary>
    Private Function ReadyTool(ByVal CommandID As Integer) As cAddinTool
        Dim entry As cAddinTool = Nothing
        ' AndAlso stops at a missing key, so entry is never read as Nothing. 1201 needs tool 12 to
        ' be both initialised and licensed.
        If m_AddinTools.TryGetValue(CommandID \ 100, entry) AndAlso entry.IsInitalised AndAlso entry.IsLicensed Then Return entry
        Return Nothing
    End Function
End Module

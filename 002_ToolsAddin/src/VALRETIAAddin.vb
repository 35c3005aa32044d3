Imports VALRETIA_SolidEdgeAddin
Imports SolidEdgeFramework_VALRETIA
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Timers
Imports Microsoft.Win32




''' <summary>
''' RegisterFunction and UnregisterFunction use this GUID for the CLSID registry key, so a new GUID
''' registers a different class.
''' </summary>
<Guid("535F00BD-BC62-472e-9ED2-0F8D397947EF"), ProgId("VALRETIATools.Addin"), ComVisible(True)>
Public Class VALRETIAAddin
    Inherits SolidEdgeAddin
    Implements ISEAddInEventsEx
    Private ResourceHandle As Integer
    Private _DoInitButtons As Boolean
    Private _VersionUpdateShown As Boolean = False
    Private _application As Application
    Private _addinEx As ISEAddInEx
    ''' <summary>
    ''' Each connection point is stored with its Advise cookie, which UnhookAllEvents needs to call
    ''' Unadvise.
    ''' </summary>
    Private _connectionPointDictionary As New Dictionary(Of IConnectionPoint, Integer)
    Private logger As log4net.ILog = Nothing
    Private LicTimer As System.Timers.Timer
    Private WithEvents EdgeAppEvents As ISEApplicationEvents_Event

    Private Sub EdgeAppEvents_AfterEnvironmentActivate(theEnvironment As Object) Handles EdgeAppEvents.AfterEnvironmentActivate
        Dim env As Environment = TryCast(theEnvironment, Environment)
        If env IsNot Nothing Then
            ' Runs only for a non-"Application" environment in a visible application. Both methods
            ' keep their own flag, so once a dialog has been shown, later activations don't repeat
            ' it.
            If env.Name <> "Application" And _application.Visible Then
                ShowLicenseTimeLeft()
                Call ShowNewVersionMessage()
            End If
        End If
    End Sub

    Public Overrides Sub AddinOnConnection(ByVal application As Application, ByVal ConnectMode As SeConnectMode, ByVal AddInInstance As AddIn)
        'This method gets called when Solid Edge is started after the add-in has been
        'Use this function to initalize the add-in
        MyBase.AddinOnConnection(application, ConnectMode, AddInInstance)
        _application = application
        _addinEx = CType(AddInInstance, ISEAddInEx)
        ' Only the first dotted part is used as the major version, so "12.34" gives 12.
        Dim myVersion() As String = _application.Version.Split("."c)
        Dim SEMainVersion As Integer
        Try
            ' If that part isn't numeric, SEMainVersion stays 0 and connection goes on.
            SEMainVersion = CInt(myVersion(0))
        Catch ex As Exception
            'Bug daynamic Solid Edge Addin
        End Try
        myVersion = Nothing
        ' logger is Nothing until this call, so no logging may move above it.
        InitLogging(Me.GetType().Namespace)
        logger.Info("-------------------------------------------------------")
        logger.Info("--- OnConnection: VALRETIA SE TOOLS Addin for Solid Edge")
        logger.Info("-------------------------------------------------------")
        logger.Info("Solid Edge Version: " & _application.Version)
        logger.Info(".NET Version: " & System.Environment.Version.ToString())
        InitCommands(SEMainVersion, _application, _addinEx)
        AddInInstance.Description = vbLf & m_AddinTools.RibbonTabName
        If m_AddinTools.TestMode Then logger.Debug("After InitCommands, Addin Tab: " & AddInInstance.Description)

        If m_AddinTools.TestMode Then logger.Debug("Start add links to StartupPage")
        ' The Integer is converted to the String parameter, so a failed version parse uses the key
        ' "Version 0".
        SEHomeLinks.AddVALRETIAUserLink(SEMainVersion)
        If m_AddinTools.TestMode Then logger.Debug("End add links to StartupPage")

        If m_AddinTools.AutoUpdatePrefs Then logger.Info("Force SE to update UI for this AddIn")
        AddInInstance.GuiVersion = m_AddinTools.GetToolsHashCode(m_AddinTools.AutoUpdatePrefs)
        logger.Debug("The addin GUI Version is " & AddInInstance.GuiVersion)
        logger.Debug("The addin assigned GUID is " & AddInInstance.GUID)
        ' Assigning the WithEvents field attaches EdgeAppEvents_AfterEnvironmentActivate.
        EdgeAppEvents = CType(_application.ApplicationEvents, ISEApplicationEvents_Event)

        If m_AddinTools.TestMode Then logger.Debug("Hook to events")

        ' Advises this object on the add-in's ISEAddInEventsEx connection point, so command,
        ' update and help events arrive here.
        HookEvents(_addinEx, GetType(ISEAddInEventsEx).GUID)
        logger.Info("Finish AddinOnConnection")
    End Sub

    ' Description:
    '   This function gets called when Solid Edge exits or when then add-in
    '   gets unloaded via the ISEAddInEx.Unload method; in both case the
    '   method below gets called. Use this function to unload the add-in
    '   an clean up any unmanaged resources allocated by the add-in.
    Public Overrides Sub AddinOnDisconnection(ByVal DisconnectMode As SeDisconnectMode)
        ' The events are unadvised and the dictionary is cleared, so a second disconnect unhooks
        ' nothing.
        MyBase.AddinOnDisconnection(DisconnectMode)
        logger.Info("-------------------------------------------------------")
        logger.Info("--- OnDisconnection")
        logger.Info("-------------------------------------------------------")
        logger.Info("terminate command")
        TerminateCommands()
        UnhookAllEvents()
        ' Clearing the WithEvents field detaches EdgeAppEvents_AfterEnvironmentActivate.
        EdgeAppEvents = Nothing
        logger.Info("After terminate")
    End Sub


    ' AddinOnConnectToEnvironment is called with the Environment (Part.Document, etc...) that a Part or Draft
    ' document is started in.
    Public Overrides Sub AddinOnConnectToEnvironment(ByVal environment As Environment, ByVal firstTime As Boolean)
        MyBase.AddinOnConnectToEnvironment(environment, firstTime)
        If m_AddinTools.TestMode Then logger.Debug("OnConnectToEnvironment for " & environment.CATID)

        ' Info and buttons are set up only when GenerateEnvironmentCommands returns True.
        ' m_Environments.Item throws if the CATID is missing.
        If GenerateEnvironmentCommands(environment.CATID) Then
            logger.Info("SetAddinInfo for " & m_Environments.Item(environment.CATID).Name & " (" & environment.CATID & ")")
            Dim filename As String = Assembly.GetExecutingAssembly().Location
            ' This assembly's module handle is the resource handle passed to SetAddInInfo. Each
            ' environment connection overwrites it.
            ResourceHandle = Win32.api_LoadLibrary(filename)
            With m_Environments.Item(environment.CATID)
                If .CommandCount > 0 Then
                    Try
                        ' A failure here is only logged, and the buttons below are still created.
                        _addinEx.SetAddInInfo(ResourceHandle, environment.CATID, m_AddinTools.RibbonTabName, -1, -1, -1, -1, .CommandCount, m_CommandText, .SECommandIds)
                    Catch ex As Exception
                        logger.Error("Failed to set SetAddInInfo")
                    End Try
                End If

                'Do we need to re-create the command bar buttons?
                If firstTime Then
                    logger.InfoFormat("Create {0} command bar buttons for environment. ", .CommandCount)
                    'We need to generate the command bar buttons immidiately
                    For index = 0 To .CommandCount - 1
                        ' Each button fails on its own, so one bad icon or style doesn't stop the
                        ' rest.
                        Try
                            Dim NameParm As String = String.Format("{0}" & vbLf & "{1}", m_AddinTools.RibbonTabName, .GroupNames(index))
                            .Buttons(index) = _addinEx.AddCommandBarButton(environment.CATID, NameParm, .CommandIds(index))
                            .Buttons(index).LoadFace(.CommandIcons(index))
                            .Buttons(index).Style = CType(.CommandStyles(index), SeButtonStyle)
                            ' Help files are set only without HTML help. With HTML help, F1 goes
                            ' through OnCommandOnLineHelp instead.
                            If Not m_UseHTMLHelp Then
                                If .CommandHelpFile(index) = "" Then
                                    .Buttons(index).HelpFile = m_ReleasenotesHelpFile
                                    ' Without a help file of its own, the command points into the
                                    ' release notes at its ID rounded down to the hundred by
                                    ' integer division, so 1234 gives 1200.
                                    .Buttons(index).HelpContextId = (.CommandIds(index) \ 100) * 100
                                Else
                                    .Buttons(index).HelpFile = .CommandHelpFile(index)
                                    .Buttons(index).HelpContextId = .CommandHelpIndex(index)
                                End If
                            End If
                        Catch ex As Exception
                            logger.Error("Failed to set CommandBarButton")
                        End Try
                    Next
                Else
                    logger.InfoFormat("Environment has {0} command bar buttons. ", .CommandCount)
                    'Indicate that we need to reinitalize the buttons in OnCommandUpdateUI after
                    'the active environment has been activated.
                    _DoInitButtons = True
                End If
            End With
        End If
    End Sub

    ' OnCommand is called in the add-in when the user executes a command defined in
    ' ArrayOne of SetAddInInfo, the vba sub name may be different or master.bas may
    ' need to be updated if SetAddInInfo is modified.
    Public Sub OnCommand(ByVal CommandID As Integer) Implements SolidEdgeFramework_VALRETIA.ISEAddInEvents.OnCommand
        If m_AddinTools.TestMode Then
            logger.Debug("OnCommand:  " & CommandID)
        End If
        CallToolCommand(CommandID, _application.ActiveDocument)
    End Sub

    ' The OnCommand1 method exists for backward compatibilty,
    ' please reimplement the Sub with the name OnCommand to handle events.
    ' OnCommand is called in the add-in when the user executes a command defined in
    ' ArrayOne of SetAddInInfo, the vba sub name may be different or master.bas may
    ' need to be updated if SetAddInInfo is modified.
    Public Sub OnCommand1(ByVal CommandID As Integer) Implements ISEAddInEvents.OnCommand1
        'not used anymore
    End Sub

    Public Sub OnCommandUpdateUI(ByVal CommandID As Integer, ByRef nCmdFlags As Integer, ByRef MenuItemText As String, ByRef nIDBitmap As Integer) Implements ISEAddInEvents.OnCommandUpdateUI
        'Check if we need to update the command bar button the selected environment
        'This happens if user opens a document belonging to a new environment for the first time
        'The OnConnectToEnvironment routine cannot setup the command bar buttons becuase they are
        'are assigned to the active environment which is not necessarily the environment to which addin on connect to environment is referring.
        '
        'NOTE: This needs to be set by VALRETIA-SE not by us (If possible)
        '
        Dim CurrentEnvironment As Environment = _application.Environments.Item(_application.ActiveEnvironment)
        ' This runs on every UI update, and the flag keeps the button search to the first update
        ' after a deferred connect.
        If _DoInitButtons Then
            Dim Button As CommandBarButton = Nothing
            Dim CmdBars As CommandBars = Nothing
            CmdBars = CurrentEnvironment.CommandBars
            With m_Environments.Item(CurrentEnvironment.CATID)
                ' CommandIds and SECommandIds are indexed in parallel and must have the same
                ' length.
                For Index As Integer = 0 To .CommandIds.Count - 1
                    Button = CType(CmdBars.FindControl(SeControlType.seControlTypeButton, .SECommandIds(Index), Nothing, Nothing), CommandBarButton)
                    If Button IsNot Nothing Then
                        ' The flag is cleared as soon as any button is found. If none is found,
                        ' the search repeats on the next update.
                        _DoInitButtons = False
                        Button.LoadFace(.CommandIcons(Index))
                        Button.Style = CType(.CommandStyles(Index), SeButtonStyle)
                        If Not m_UseHTMLHelp Then
                            If .CommandHelpFile(Index) = "" Then
                                Button.HelpFile = m_ReleasenotesHelpFile
                                Button.HelpContextId = (.CommandIds(Index) \ 100) * 100
                            Else
                                Button.HelpFile = .CommandHelpFile(Index)
                                Button.HelpContextId = .CommandHelpIndex(Index)
                            End If
                        End If
                    End If
                Next
            End With
            ReleaseCOM(CmdBars)
            ReleaseCOM(Button)
            ReleaseCOM(CurrentEnvironment)
        End If

        ' You may update the Flags to disable,enable, add check marks to the addin command
        ' Each bit in flags corresponds to an option, if the bit set to 1 the option is set:
        '
        '   Bit   Flags
        '   ====  =====
        '   1     Disabled
        '   2     Checked
        '
        '   Flags = 0 ... Enable the commandbutton
        '   Flags = 1 ... Disable the commandbutton
        '   Flags = 2 ... Add a check mark to the button
        '   Flags = 3 ... Disable & Check the commandbutton
        nCmdFlags = UpdateToolCommand(CommandID)

        Dim NewCommandText As String = GetCommandUpdateText(CommandID)
        If Not String.IsNullOrEmpty(NewCommandText) Then
            logger.DebugFormat("Command active={0}, {1}={2}", nCmdFlags, CommandID, NewCommandText)
            ' 1024 is added to the flags from UpdateToolCommand, so the disabled and checked bits
            ' stay.
            nCmdFlags = nCmdFlags Or 1024 ' Text=1024

            ' To override the default command name, change the value of the Text parameter
            MenuItemText = NewCommandText
        End If
    End Sub

    Public Sub OnCommandUpdateUI1(ByVal CommandID As Integer, ByRef CommandFlags As Integer, ByRef MenuItemText As String, ByRef BitmapID As Integer) Implements ISEAddInEvents.OnCommandUpdateUI1
        ' Does nothing, the OnCommandUpdateUI method has been implemented instead.
    End Sub

    ' This function is not used since AddinOnCommandHelp is used in its place.
    Public Sub OnCommandHelp(ByVal hFrameWindow As Integer, ByVal nHelpCmdID As Integer, ByVal nCmdID As Integer) Implements SolidEdgeFramework_VALRETIA.ISEAddInEvents.OnCommandHelp
        MsgBox("Command Help: Window: " & hFrameWindow & ", HelpID: " & nHelpCmdID & ", CommandID: " & nCmdID)
    End Sub

    ' The OnCommandHelp1 method exists for backward compatibilty,
    ' please reimplement the Sub with the name OnCommandHelp to handle events.
    Public Sub OnCommandHelp1(ByVal hFrameWnd As Integer, ByVal HelpCommandID As Integer, ByVal CommandID As Integer) Implements SolidEdgeFramework_VALRETIA.ISEAddInEvents.OnCommandHelp1
        ' Does nothing, the OnCommandHelp method has been implemented instead.
    End Sub

    ' This function gets called when the user presses F1 while an add-in
    ' command is active.
    Public Sub OnCommandOnLineHelp(ByVal HelpCmdID As Integer, ByVal CmdID As Integer, ByRef HelpURL As String) Implements SolidEdgeFramework_VALRETIA.ISEAddInEvents.OnCommandOnLineHelp
        ' This implementation provides context-sensitive help.
        Dim strURL As String = GetHelpURL(CmdID)
        ' An empty URL leaves HelpURL as passed in.
        If strURL <> "" Then HelpURL = strURL
    End Sub


    '****************************************************************************************************************
    '*** Addin Private Code
    '****************************************************************************************************************
    Private Sub InitLogging(ByVal configEmbeddedNamespace As String)
        Dim thisAssembly As Assembly = Assembly.GetExecutingAssembly()
        Dim configPath As String = Path.Combine(Path.GetDirectoryName(thisAssembly.Location), "SEToolsAddinLogConfig.xml")

        ' A config file next to the assembly wins. The embedded config is the fallback when the
        ' file is missing or doesn't configure the repository.
        If File.Exists(configPath) Then
            log4net.Config.XmlConfigurator.Configure(New FileInfo(configPath))

            ' If the configuration file is corrupted, then XmlConfigurator.Configure
            ' will fail to properly load the embedded backup config file.
            ' In this case, we need to load the backup config file manually.
            If Not log4net.LogManager.GetRepository().Configured Then
                LoadEmbeddedConfig(configEmbeddedNamespace, "log4netConfig.xml", thisAssembly)
            End If

            ' The logger is taken after configuration, so it uses the loaded appenders.
            logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
            logger.Info("Start logging. Use log config from : " & configPath)
        Else
            LoadEmbeddedConfig(configEmbeddedNamespace, "log4netConfig.xml", thisAssembly)
            logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
            logger.Info("Start logging. Use log config embedded")
        End If
    End Sub

    Private Sub ShowLicenseTimeLeft()
        ' Normal licenses never set the flag and show nothing. Trial and Company set it after one
        ' check. Other modes set it only if a license is needed.
        If Not m_AddinTools.LicenseWarningShown Then
            'Show License time Warning
            Select Case m_AddinTools.ToolLicenseMode
                Case VALRETIATools_Licenses.eLicenseForm.Normal
                    'OK
                Case VALRETIATools_Licenses.eLicenseForm.Trial, VALRETIATools_Licenses.eLicenseForm.Company
                    ' Zero or fewer days means expired. Otherwise it warns within the threshold,
                    ' so a threshold of 14 warns at 10 days left but not at 20.
                    If m_AddinTools.LicenseDaysLeft <= 0 Then
                        MsgBox(m_AddinTools.GetNlsWithDefault(m_NLS, "VALRETIAToolsAddin.LicensePeriod", "License period expired"), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
                    Else
                        If m_AddinTools.LicenseDaysLeft <= m_AddinTools.LicenseWarnThreshold Then
                            ' \(0) and \(1) take the days left and the license count.
                            MsgBox(m_AddinTools.GetNlsWithDefault(m_NLS, "VALRETIAToolsAddin.LicensePeriodDaysLeft", "License period will end in \(0) days!\nLicense count = \(1)", m_AddinTools.LicenseDaysLeft.ToString, m_AddinTools.LicenseCount.ToString), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
                        End If
                    End If
                    m_AddinTools.LicenseWarningShown = True
                Case Else
                    If m_AddinTools.NeedsAnyLicense Then
                        MsgBox(m_AddinTools.GetNlsWithDefault(m_NLS, "VALRETIAToolsAddin.LicenseInvalid", "Invalid License", m_AddinTools.LicenseErrorText), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
                        m_AddinTools.LicenseWarningShown = True
                    End If
            End Select
        End If
    End Sub

    Private Sub ShowNewVersionMessage()
        ' The flag is set whether or not the check ran, except when no setup version exists, which
        ' logs an error on every activation.
        If Not _VersionUpdateShown Then
            If Not m_AddinTools.SetupVersion Is Nothing Then
                If Not m_AddinTools.HideNewVersionMessage Then
                    Dim ToolsVersion As String = ""
                    Dim SEVersion As String = ""
                    Dim HasNew As Boolean = InternetHelper.NewVersionAvailable(m_AddinTools.SetupVersion, m_AddinTools.SEVersion, ToolsVersion, SEVersion)
                    If HasNew Then
                        logger.InfoFormat("New version is available: Tools={0}, Solid Edge={1}", ToolsVersion, SEVersion)
                        _VersionUpdateShown = True
                        Dim newVersionDialog As New VersionDialog()
                        newVersionDialog.NewSeVersion = SEVersion
                        newVersionDialog.NewVersion = ToolsVersion
                        newVersionDialog.ShowDialog()
                    Else
                        logger.Info("No new versions found")
                    End If
                Else
                    logger.Info("Version info message is hidden, no test for version on VALRETIA web site!")
                End If
                _VersionUpdateShown = True
            Else
                logger.Error("No Setup Version found")
            End If
        End If
    End Sub

    Private Sub LoadEmbeddedConfig(ByVal assemblyNamespace As String, ByVal configFileName As String, ByVal asm As Assembly)
        ' The resource must be embedded under "<namespace>.log4netConfig.xml", with the namespace
        ' taken from this type.
        Dim configStream As Stream = asm.GetManifestResourceStream(assemblyNamespace & "." & configFileName)
        log4net.Config.XmlConfigurator.Configure(configStream)
        configStream.Close()
    End Sub

    ''' <summary>
    ''' Releases the runtime callable wrapper's reference, so the object must not be used
    ''' afterwards. Nothing is skipped.
    ''' </summary>
    Private Sub ReleaseCOM(ByVal ThisObject As Object)
        If ThisObject IsNot Nothing Then
            Marshal.ReleaseComObject(ThisObject)
        End If
    End Sub

    Private Sub StartHeartBeat()
        ' Timer auf 10 sekunden setzen
        LicTimer = New System.Timers.Timer(10000)
        LicTimer.Enabled = True
        AddHandler LicTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf OnTimedEvent)
    End Sub

    Private Shared Sub OnTimedEvent(source As Object, e As ElapsedEventArgs)
    End Sub

    Private Sub HookEvents(eventSource As Object, eventGuid As Guid)
        Dim connectionPoint As IConnectionPoint = Nothing
        Dim cookie As Integer = 0
        ' The CType throws InvalidCastException if the source is not a connection point container.
        Dim cpc As IConnectionPointContainer = CType(eventSource, IConnectionPointContainer)

        cpc.FindConnectionPoint(eventGuid, connectionPoint)

        If connectionPoint IsNot Nothing Then
            ' Hook an event handler to the event.
            connectionPoint.Advise(Me, cookie)

            ' Save the connectionPoint and cookie in the dictionary.
            _connectionPointDictionary.Add(connectionPoint, cookie)
        End If
    End Sub

#Region "off Methods and properties"
    Private Sub UnhookAllEvents()
        For Each entry As KeyValuePair(Of IConnectionPoint, Integer) In _connectionPointDictionary
            entry.Key.Unadvise(entry.Value)
        Next

        ' Cleared only after every Unadvise, so the cookies stay available while unhooking.
        _connectionPointDictionary.Clear()
    End Sub

#End Region
    '****************************************************************************************************************
    '*** Addin Public Code
    '****************************************************************************************************************

    <ComRegisterFunction()>
    Public Shared Sub RegisterFunction(ByVal t As Type)
        Dim keyAddin As RegistryKey = Nothing
        Dim summary As RegistryKey = Nothing
        Dim assemblyTitleAttribute As AssemblyTitleAttribute
        Dim assemblyDescriptionAttribute As AssemblyDescriptionAttribute
        'Get Solid Edge Environments to register for (installed ones)
        Dim SeEnvInfos As EnvironmentInfos = Nothing
        ' This runs outside the Try, so an exception here is not swallowed like those below.
        GetMyEnvironments(SeEnvInfos)

        Try
            'Open the subkey for editing
            keyAddin = Registry.ClassesRoot.CreateSubKey("CLSID\{" + t.GUID.ToString() + "}")
            keyAddin.SetValue("AutoConnect", 1)

            If t.Assembly.IsDefined(GetType(AssemblyTitleAttribute), True) Then
                assemblyTitleAttribute = CType(Attribute.GetCustomAttribute(t.Assembly, GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
                keyAddin.SetValue("409", assemblyTitleAttribute.Title)
                keyAddin.SetValue("407", assemblyTitleAttribute.Title)
            End If

            If t.Assembly.IsDefined(GetType(AssemblyDescriptionAttribute), True) Then
                assemblyDescriptionAttribute = CType(Attribute.GetCustomAttribute(t.Assembly, GetType(AssemblyDescriptionAttribute)), AssemblyDescriptionAttribute)

                summary = keyAddin.CreateSubKey("Summary")
                summary.SetValue("", "description of this Solid Edge AddIn")
                summary.SetValue("409", assemblyDescriptionAttribute.Description)
                summary.SetValue("407", assemblyDescriptionAttribute.Description)
                summary.Close()
            End If

            'Implemented Categories
            keyAddin.CreateSubKey("Implemented Categories\{26B1D2D1-2B03-11d2-B589-080036E8B802}")

            'Environment Only Categories:
            For index = 0 To SeEnvInfos.Count - 1
                Console.WriteLine("Register for environment " & SeEnvInfos.Values(index).ID & "(" & SeEnvInfos.Values(index).Name & ")")
                keyAddin.CreateSubKey("Environment Categories\" & SeEnvInfos.Values(index).ID)
            Next
            Console.WriteLine("Assembly location " & Path.GetDirectoryName(t.Assembly.Location))
            Dim DocHelpFileEN As String = ""
            Dim DocHelpFileDE As String = ""

            ' If no setup version is recorded this is Nothing, the next line throws, and the Catch
            ' skips the Help key.
            Dim SetupVersion As Version = GetSetupVersion()
            Console.WriteLine("VALRETIA SE Tools Setup Version : " & SetupVersion.ToString)
            DocHelpFileEN = GetReleaseNotesHelp(Path.Combine(Path.GetDirectoryName(t.Assembly.Location), "Docs"), SetupVersion, "en")
            DocHelpFileDE = GetReleaseNotesHelp(Path.Combine(Path.GetDirectoryName(t.Assembly.Location), "Docs"), SetupVersion, "de")
            Console.WriteLine("EN: " & DocHelpFileEN)
            Console.WriteLine("DE: " & DocHelpFileDE)

            ' The Help key is written if either language has a file. The missing one is stored as
            ' an empty string.
            If DocHelpFileEN <> "" Or DocHelpFileDE <> "" Then
                Dim HelpKey As RegistryKey
                HelpKey = keyAddin.CreateSubKey("Help")
                HelpKey.SetValue("409", DocHelpFileEN)
                HelpKey.SetValue("407", DocHelpFileDE)
                HelpKey.Close()
            End If
        Catch ex As Exception
            'Not required that this works
        Finally
            'Close the key
            If summary IsNot Nothing Then summary.Close()
            If keyAddin IsNot Nothing Then keyAddin.Close()
        End Try
    End Sub

    Friend Shared Function GetSetupVersion() As Version
        Dim rtnVersion As System.Version = Nothing
        Dim sVersion As String = ""
        Try
            ' A missing key or value gives "" and so Nothing. An unparsable version throws and
            ' also gives Nothing.
            sVersion = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\VALRETIA_SE Tools", "DisplayVersion", ""))
            If sVersion <> "" Then
                rtnVersion = New System.Version(sVersion)
            Else
                rtnVersion = Nothing
            End If
        Catch ex As Exception
            rtnVersion = Nothing
        End Try
        Return rtnVersion
    End Function

    <ComUnregisterFunction()>
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Try
            'Remove subkey from registry
            Registry.ClassesRoot.DeleteSubKeyTree("CLSID\{" + t.GUID.ToString() + "}")
        Catch ex As Exception
            'Not required that this works
        End Try
    End Sub

End Class

Imports System.IO
Imports Microsoft.Win32
Imports SolidEdgeFramework_VALRETIA
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each test, so every test connects again. The module globals are
''' shared across tests, which is why parallel runs are turned off for the assembly.
''' </summary>
Public Class AddinTests
    Private ReadOnly DocumentFile As String = Path.GetTempFileName()
    Private ReadOnly SEApplication As New Application With {.Visible = False}
    Private ReadOnly Addin As New VALRETIAAddin
    Private ReadOnly Instance As AddIn

    ''' <summary>Connects a new add-in to a hidden host application, as the host does at its start.</summary>
    Public Sub New()
        ' The licensed test expects the tool to add "Part Number=BR100" to this document.
        File.WriteAllLines(DocumentFile, {"Environment=Part", "[SummaryInformation]", "Title=BR100 - Bracket", "[Custom]", "Material=Steel"})
        SEApplication.ActiveDocument = New SolidEdgeDocument(DocumentFile)
        ' Creates the host's version key under the current user, which the connection test later
        ' reads links from.
        Registry.CurrentUser.CreateSubKey("Software\Siemens\Solid Edge\Version 224").Close()
        ' The "B" format wraps the GUID in braces.
        Instance = New AddIn(SEApplication, GetType(VALRETIAAddin).GUID.ToString("B"))
        Addin.OnConnection(SEApplication, SeConnectMode.seConnectAtStartup, Instance)
    End Sub

    ''' <summary>
    ''' Connects the add-in to the Part environment as a first-time connection and returns that
    ''' environment's buttons.
    ''' </summary>
    Private Function PartButtons() As List(Of CommandBarButton)
        Dim part As Environment = SEApplication.Environments.Item("Part")
        Addin.OnConnectToEnvironment(part.CATID, part, True)
        Return part.CommandBars.Buttons
    End Function

    <Fact>
    Public Sub ConnectionFindsTheLicenceRefusedAndMakesNoButtons()
        ' The connection stores the unforced tools hash as GuiVersion, and the description begins
        ' with a line feed.
        Assert.Equal(vbLf & "VALRETIA Tools", Instance.Description)
        Assert.Equal(m_AddinTools.GetToolsHashCode(False), Instance.GuiVersion)
        Assert.Equal("https://www.vendor.example", Registry.CurrentUser.OpenSubKey("Software\Siemens\Solid Edge\Version 224\StartupPage\CurrentLinks").GetValue("Vendor Home"))
        Assert.False(m_AddinTools(12).IsLicensed)
        Assert.Empty(PartButtons())
        ' Starts at 0 so that 1 proves the update wrote "disabled": ReadyTool refuses the
        ' unlicensed tool 12.
        Dim flags As Integer = 0
        Instance.EventSinks.Single().OnCommandUpdateUI(1201, flags, "", 0)
        Assert.Equal(1, flags)
        ' The unlicensed command does nothing, so the document gains no part number.
        Instance.EventSinks.Single().OnCommand(1201)
        Assert.DoesNotContain("Part Number", File.ReadAllText(DocumentFile))
    End Sub

    <Fact>
    Public Sub LicensedToolGetsAButtonThatMapsTheDocument()
        ' Forces the licence and sets up the environments again, so the next connection makes the
        ' button.
        m_AddinTools(12).IsLicensed = True
        m_Environments.SetupEnvironments()
        Dim button As CommandBarButton = Assert.Single(PartButtons())
        ' 1201 is command 1 of tool 12.
        Assert.Equal(New Object() {1201, "VALRETIA Tools" & vbLf & "Properties", SeButtonStyle.seButtonIconAndCaptionBelow, 1200}, New Object() {button.CommandId, button.Caption, button.Style, button.HelpContextId})
        Assert.NotEmpty(button.Face)
        ' Starts at -1 so that 0 proves the update wrote "enabled".
        Dim flags As Integer = -1
        Instance.EventSinks.Single().OnCommandUpdateUI(button.CommandId, flags, "", 0)
        Assert.Equal(0, flags)
        Instance.EventSinks.Single().OnCommand(button.CommandId)
        Assert.Contains("Part Number=BR100", File.ReadAllLines(DocumentFile))
        ' Disconnecting terminates the tools, which clears Tool, and removes the event sink.
        Addin.OnDisconnection(SeDisconnectMode.seDisconnectAtShutdown)
        Assert.Null(m_AddinTools(12).Tool)
        Assert.Empty(Instance.EventSinks)
    End Sub

    <Fact>
    Public Sub RegistrationWritesOneEnvironmentCategoryPerHostEnvironment()
        Dim key As String = "CLSID\{" & GetType(VALRETIAAddin).GUID.ToString() & "}"
        VALRETIAAddin.RegisterFunction(GetType(VALRETIAAddin))
        ' The test expects 5 host environments here, one category key for each.
        Assert.Equal(5, Registry.ClassesRoot.OpenSubKey(key & "\Environment Categories").SubKeyCount)
        VALRETIAAddin.UnregisterFunction(GetType(VALRETIAAddin))
        ' Unregistering removes the whole CLSID key, not only its categories.
        Assert.Null(Registry.ClassesRoot.OpenSubKey(key))
    End Sub

    <Fact>
    Public Sub NlsTextsTakeArgumentsAndFallBackToTheDefault()
        ' "3" and "5" replace \(0) and \(1), and \n becomes vbCrLf. The key must be in
        ' ToolsAddinNLS.txt.
        Assert.Equal("License period will end in 3 days!" & vbCrLf & "License count = 5", m_AddinTools.GetNlsWithDefault(m_NLS, "VALRETIAToolsAddin.LicensePeriodDaysLeft", "", "3", "5"))
        ' A missing key falls back to the default, which still takes the arguments.
        Assert.Equal("Missing 7", m_AddinTools.GetNlsWithDefault(m_NLS, "No.Such.Key", "Missing \(0)", "7"))
    End Sub

    <Fact>
    Public Sub GroupsAndCommandsTakeTheNextFreeKey()
        ' Groups is set here because cEnvironmentInfo does not create the list itself.
        Dim environment As New cEnvironmentInfo With {.Groups = New SortedList(Of Integer, cGroupInfo)}
        Assert.Equal(1, environment.AddGroupByKey(1, "Properties"))
        ' Key 1 is taken, so "Drawing" goes to 2.
        Assert.Equal(2, environment.AddGroupByKey(1, "Drawing"))
        ' An existing name returns its own key, 1, and index 3 is ignored.
        Assert.Equal(1, environment.AddGroupByKey(3, "Properties"))
        environment.Groups(1).AddCommandByKey(1, 12, 1)
        ' Index 1 is taken, so the command goes to index 2 and is stored as 13 * 100 + 2 = 1302.
        environment.Groups(1).AddCommandByKey(1, 13, 2)
        Assert.Equal({1201, 1302}, environment.Groups(1).Commands.Values)
    End Sub

    <Fact>
    Public Sub GuiVersionStaysUnlessForced()
        Assert.Equal(m_AddinTools.GetToolsHashCode(False), m_AddinTools.GetToolsHashCode(False))
        ' A forced hash adds Date.Now.Ticks, so it differs from the stable one.
        Assert.NotEqual(m_AddinTools.GetToolsHashCode(False), m_AddinTools.GetToolsHashCode(True))
    End Sub

    <Fact>
    Public Sub NewVersionIsReadFromTheVersionInformation()
        Dim info As String = Path.GetTempFileName()
        File.WriteAllLines(info, {"ToolsVersion=2.6.0.0", "SEVersion=224"})
        ' WebClient also reads file URIs, so no server is needed.
        m_AddinTools.VersionInfoURL = New Uri(info).AbsoluteUri
        Dim toolsVersion As String = "", seVersion As String = ""
        Assert.True(InternetHelper.NewVersionAvailable(New Version(2, 5), 224, toolsVersion, seVersion))
        Assert.Equal({"2.6.0.0", "224"}, {toolsVersion, seVersion})
        ' An equal tools version and an equal Solid Edge version give False.
        Assert.False(InternetHelper.NewVersionAvailable(New Version(2, 6, 0, 0), 224, toolsVersion, seVersion))
        m_AddinTools.VersionInfoURL = New Uri(info & ".missing").AbsoluteUri
        ' A missing file makes the download throw, which the method turns into False.
        Assert.False(InternetHelper.NewVersionAvailable(New Version(1, 0), 100, toolsVersion, seVersion))
    End Sub
End Class

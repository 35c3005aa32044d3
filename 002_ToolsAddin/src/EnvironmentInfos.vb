' Keeps a key-sorted table of environment records, keyed case-insensitively, and fills each
' record's group and command layout from the add-in tools. AddEnvironment creates each record once
' with an empty group list. ContainsKey and Item look records up by lower-cased ID, and Keys and
' Values walk them by position. SetupEnvironments runs over m_Environments and asks each usable
' tool for its command IDs in that environment. It then files each command under a group parsed
' from the tool's group string.
Imports System.Collections.ObjectModel


Friend Class EnvironmentInfos
    Private logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Keyed by the lower-cased environment ID, so access by index follows sorted key order, not
    ''' the order of insertion.
    ''' </summary>
    Private _SeEnvInfos As New SortedList(Of String, cEnvironmentInfo)

    Public ReadOnly Property Count() As Integer
        Get
            Return _SeEnvInfos.Count
        End Get
    End Property

    Public Sub AddEnvironment(ByVal EnvironmentName As String, ByVal EnvironmentID As String)
        ' Lower-casing makes IDs that differ only in case the same entry; adding an ID that
        ' already exists is ignored and keeps the first name.
        Dim EnvKey As String = EnvironmentID.ToLower
        If Not _SeEnvInfos.ContainsKey(EnvKey) Then
            Dim EnvInfo As New cEnvironmentInfo
            EnvInfo.ID = EnvKey
            EnvInfo.Name = EnvironmentName
            _SeEnvInfos.Add(EnvKey, EnvInfo)
            ' Each new record starts with an empty group list keyed by group index, ready for
            ' AddGroupByKey.
            _SeEnvInfos(EnvKey).Groups = New SortedList(Of Integer, cGroupInfo)
        End If
    End Sub

    Public Function ContainsKey(ByVal envKey As String) As Boolean
        Return _SeEnvInfos.ContainsKey(envKey.ToLower)
    End Function

    Public Function Item(ByVal envKey As String) As cEnvironmentInfo
        Return _SeEnvInfos.Item(envKey.ToLower)
    End Function

    ''' <summary>
    ''' Positional access into the sorted keys; index must lie between 0 and Count - 1.
    ''' </summary>
    Public Function Keys(ByVal index As Integer) As String
        Return _SeEnvInfos.Keys(index)
    End Function

    Public Function Values(ByVal index As Integer) As cEnvironmentInfo
        Return _SeEnvInfos.Values(index)
    End Function

    Friend Sub SetupEnvironments()
        logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

        logger.Info("SetupEnvironments...")
        Dim EnvCATID As String
        Dim ToolIndex As Integer
        Dim CommandID As Short
        Dim ToolCommandIds As Collection(Of Integer)
        Dim GroupIndex As Integer
        Dim index As Integer
        Dim GroupCmdIndex As Integer
        Dim Parms() As String
        For index = 0 To m_Environments.Count - 1
            EnvCATID = m_Environments.Keys(index)
            logger.Debug("Environment: " & m_Environments.Values(index).ToString)
            For ToolIndex = 0 To m_AddinTools.Count - 1
                ' Only tools that are initialised, enabled, licensed and have at least one command
                ' contribute to an environment.
                If m_AddinTools.Values(ToolIndex).IsInitalised AndAlso (m_AddinTools.Values(ToolIndex).Enabled And m_AddinTools.Values(ToolIndex).IsLicensed) AndAlso m_AddinTools.Values(ToolIndex).Commands.Count > 0 Then
                    Dim ToolKey As Integer = m_AddinTools.Keys(ToolIndex)
                    ToolCommandIds = CType(m_AddinTools.Values(ToolIndex).Tool.GetEnvironmentCommands(EnvCATID), Collection(Of Integer))
                    If ToolCommandIds IsNot Nothing Then
                        For Each CommandID In ToolCommandIds
                            Parms = Nothing
                            ' A missing group entry or a non-numeric index part drops only this
                            ' command, and the loop goes on with the next one.
                            Try
                                ' The group string reads name[:command slot[:group index]]; for
                                ' example "Edit:3:2" puts the command in slot 3 of group 2 named
                                ' Edit, while "Edit" alone gives slot 1 of group 1.
                                Parms = m_AddinTools.Values(ToolIndex).Groups(CommandID).Split(":"c)
                                If Parms.Length > 1 Then
                                    GroupCmdIndex = CInt(Parms(1))
                                Else
                                    GroupCmdIndex = 1
                                End If
                                If Parms.Length > 2 Then
                                    GroupIndex = CInt(Parms(2))
                                Else
                                    GroupIndex = 1
                                End If
                                ' An empty name part, as in ":5", is filed under "Unknown".
                                If Parms(0) = "" Then Parms(0) = "Unknown"
                                ' AddGroupByKey returns the group's position, which then indexes
                                ' Groups to add the command.
                                Dim idx As Integer = m_Environments.Item(EnvCATID).AddGroupByKey(GroupIndex, Parms(0))
                                m_Environments.Item(EnvCATID).Groups(idx).AddCommandByKey(GroupCmdIndex, ToolKey, CommandID)
                            Catch ex As Exception
                                'Wrong Groupinfo
                            End Try
                        Next
                    End If
                End If
            Next
        Next
        logger.InfoFormat("End Setup Environments [{0}]", m_Environments.Count)
    End Sub

End Class

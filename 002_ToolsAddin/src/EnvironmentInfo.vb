Imports SolidEdgeFramework_VALRETIA


''' <summary>
''' An environment of the host with its groups of commands and, filled by
''' GenerateEnvironmentCommands in group and command order, the lists for its buttons.
''' </summary>
Friend Class cEnvironmentInfo
    Public ID As String
    Public Name As String
    Public Groups As SortedList(Of Integer, cGroupInfo)
    Public CommandCount As Integer
    Public CommandIds() As Integer
    Public SECommandIds() As Integer
    Public GroupNames() As String
    Public CommandIcons() As String
    Public CommandStyles() As Integer
    Public CommandHelpFile() As String
    Public CommandHelpIndex() As Integer
    Public Buttons() As CommandBarButton

    ''' <summary>
    ''' Adds a group under the index, or under the next free key above it; a group of the same name
    ''' is reused. Returns the key used.
    ''' </summary>
    Public Function AddGroupByKey(ByVal GroupIndex As Integer, ByVal GroupName As String) As Integer
        For Each group As KeyValuePair(Of Integer, cGroupInfo) In Groups
            If group.Value.Name = GroupName Then Return group.Key
        Next
        Do While Groups.ContainsKey(GroupIndex)
            GroupIndex += 1
        Loop
        Groups.Add(GroupIndex, New cGroupInfo With {.Name = GroupName})
        Return GroupIndex
    End Function

    Public Overrides Function ToString() As String
        Return Name & " " & ID
    End Function
End Class

Friend Class cGroupInfo
    Public Name As String
    ''' <summary>The add-in command ids by command index.</summary>
    Public Commands As New SortedList(Of Integer, Integer)

    ''' <summary>Adds the tool's command under the index, or under the next free key above it.</summary>
    Public Sub AddCommandByKey(ByVal CommandIndex As Integer, ByVal ToolKey As Integer, ByVal CommandID As Integer)
        Do While Commands.ContainsKey(CommandIndex)
            CommandIndex += 1
        Loop
        Commands.Add(CommandIndex, ToolKey * 100 + CommandID)
    End Sub
End Class

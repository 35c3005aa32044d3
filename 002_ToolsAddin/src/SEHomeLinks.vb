' Reads and writes the per-user Solid Edge start-page link list under HKEY_CURRENT_USER for a
' given version. Both public routines build the version key path with getRegistryPath.
' AddVALRETIAUserLink creates the StartupPage\CurrentLinks branch when it is absent. It then adds
' the home-link value only if no value of that name exists yet.
Imports Microsoft.Win32


Module SEHomeLinks
    Private Const REG_KEY_SE_BASE As String = "Software\Siemens\Solid Edge"
    Private Const REG_KEY_VERSION As String = "Version {0}"
    Private Const REG_VALRETIA_HOME_NAME As String = "Vendor Home"
    Private Const REG_VALRETIA_HOME_URL As String = "https://www.vendor.example"
    Private logger As log4net.ILog

    Sub getUserLinks(ByVal CurrentSEVersion As String)
        Dim RegKeyPath As String
        Dim CurrentLinksKey As RegistryKey
        Dim LinksKeyValues() As String
        RegKeyPath = getRegistryPath(CurrentSEVersion)
        CurrentLinksKey = Registry.CurrentUser.OpenSubKey(RegKeyPath & "\StartupPage\CurrentLinks")
        ' With no links key for this version there is nothing to read, so the routine returns
        ' without creating one.
        If CurrentLinksKey Is Nothing Then Exit Sub
        LinksKeyValues = CurrentLinksKey.GetValueNames
        For Each s As String In LinksKeyValues
        Next
        CurrentLinksKey.Close()
    End Sub

    Public Sub AddVALRETIAUserLink(ByVal CurrentSEVersion As String)
        logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

        Try
            Dim RegKeyPath As String
            Dim CurrentLinksKey As RegistryKey
            RegKeyPath = getRegistryPath(CurrentSEVersion)
            ' Opened writable, as the link value may be set further down.
            CurrentLinksKey = Registry.CurrentUser.OpenSubKey(RegKeyPath & "\StartupPage\CurrentLinks", True)
            If CurrentLinksKey Is Nothing Then
                'Create Key
                Dim VersionKey As RegistryKey = Registry.CurrentUser.OpenSubKey(RegKeyPath, True)
                ' Missing levels are created one at a time, but the version key is only opened; if
                ' it is absent the resulting exception is logged by the handler below.
                Dim StartupPageKey As RegistryKey = VersionKey.OpenSubKey("StartupPage", True)
                If StartupPageKey Is Nothing Then
                    StartupPageKey = VersionKey.CreateSubKey("StartupPage", RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
                Dim CurrentLinksSubKey As RegistryKey = StartupPageKey.OpenSubKey("CurrentLinks")
                If CurrentLinksSubKey Is Nothing Then
                    CurrentLinksSubKey = StartupPageKey.CreateSubKey("CurrentLinks")
                End If
                CurrentLinksSubKey.Close()
                StartupPageKey.Close()
                VersionKey.Close()
                ' Reopened by full path so the rest of the routine works on a writable handle to
                ' the newly created key.
                CurrentLinksKey = Registry.CurrentUser.OpenSubKey(RegKeyPath & "\StartupPage\CurrentLinks", True)
            End If

            Dim UserLinkFound As Boolean = False
            ' Matching on the value name keeps repeated runs from adding a second copy or
            ' replacing a link the user already has.
            For Each UserLink As String In CurrentLinksKey.GetValueNames
                If UserLink = REG_VALRETIA_HOME_NAME Then
                    UserLinkFound = True
                    Exit For
                End If
            Next
            If UserLinkFound = False Then
                CurrentLinksKey.SetValue(REG_VALRETIA_HOME_NAME, REG_VALRETIA_HOME_URL)
            End If
            CurrentLinksKey.Close()
        Catch ex As Exception
            ' Registry failures are only logged, so the caller is not interrupted.
            logger.ErrorFormat("Error add home link: {0}", ex.ToString)
        End Try
    End Sub

    Private Function getRegistryPath(ByVal CurrentSEVersion As String)
        ' For CurrentSEVersion "220" the result is the base key followed by "\Version 220".
        Return REG_KEY_SE_BASE & "\" & String.Format(REG_KEY_VERSION, CurrentSEVersion)
    End Function

End Module

Imports System.Windows.Forms


''' <summary>Tells the user that the vendor offers NewVersion of the tools, for Solid Edge NewSeVersion.</summary>
Friend Class VersionDialog
    Inherits Form

    Public NewVersion As String
    Public NewSeVersion As String

    ''' <summary>
    ''' The controls are built in OnLoad, so NewVersion, NewSeVersion and m_AddinTools must be set
    ''' before the form is shown.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Text = "VALRETIA SE Tools"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ' With GrowAndShrink, the fixed dialog takes the size of the panel and its label.
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        StartPosition = FormStartPosition.CenterScreen
        Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        panel.Controls.Add(New Label With {.AutoSize = True, .Text = m_AddinTools.GetNlsWithDefault(m_NLS, "VALRETIAToolsAddin.NewVersion", "New version \(0) for Solid Edge \(1)", NewVersion, NewSeVersion)})
        panel.Controls.Add(ok)
        Controls.Add(panel)
        ' Enter presses OK. Its DialogResult closes the form when it is shown with ShowDialog.
        AcceptButton = ok
        ' The base call comes last, so Load handlers see the finished controls.
        MyBase.OnLoad(e)
    End Sub
End Class

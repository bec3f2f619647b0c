' Builds a license dialog entirely in code. It uses sizes scaled from the screen DPI and shows a
' version line that becomes a download link when UpdateChecker reports an available version.
' ShowState switches the shared controls between the not-activated and activated layouts based on
' LicenseManager.IsLicensed, while SetStatus owns the coloured message line. The constructor lays
' everything out, calls ShowState, then shows any pending notice from LicenseManager.TakeNotice.
' The primary button confirms deactivation or normalizes the typed key, awaits the matching
' LicenseManager call, and then calls ShowState before SetStatus so that the result message stays
' visible.
Imports System.Text.RegularExpressions

''' <summary>
''' The Links menu's license and version dialog. Four states share one layout:
''' activate (enter a key), activated (show the key, offer deactivate), version
''' notice (tell the user a newer version is available, with a download link),
''' and offline notice (a notice raised by the license manager).
''' </summary>
Public Class LicenseForm

    ' All sizing is derived from the screen DPI so the dialog is stable at
    ' 100 / 125 / 150% scaling (AutoScaleMode.None).
    Private ReadOnly ContentWidth As Integer

    Public Sub New()
        Me.Text = "Best Link Manager License"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.AutoScaleMode = AutoScaleMode.None
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink

        Dim scale As Double
        Using g = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
            scale = g.DpiX / 96.0
        End Using
        ' Scale is pixels per 96 DPI, so at 120 DPI it is 1.25, giving a ContentWidth of 525
        ' pixels and form padding of 15.
        ContentWidth = CInt(420 * scale)
        Me.Padding = New Padding(CInt(12 * scale))

        lblHeading.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)
        For Each lbl In {lblHeading, lblDetails, lblStatus}
            lbl.AutoSize = True
            ' A height of 0 means no height limit, so labels wrap at ContentWidth and grow
            ' downward instead of widening the dialog.
            lbl.MaximumSize = New Size(ContentWidth, 0)
            lbl.Margin = New Padding(0, 0, 0, 8)
        Next
        ' Reserving two lines of height keeps the auto-sized dialog from shifting when short
        ' status messages appear or change.
        lblStatus.MinimumSize = New Size(ContentWidth, 2 * Me.Font.Height)

        txtKey.Width = ContentWidth
        txtKey.Margin = New Padding(0, 0, 0, 8)
        txtKey.CharacterCasing = CharacterCasing.Upper
        ' The limit leaves room for separators beyond the 16 key characters, since NormalizeKey
        ' strips anything that is not a letter or digit.
        txtKey.MaxLength = 30
        txtKey.Font = New System.Drawing.Font("Consolas", 11.0!)

        lnkBuy.Text = "Buy a license"
        lnkBuy.AutoSize = True
        lnkBuy.Anchor = AnchorStyles.Left

        For Each b In {btnPrimary, btnClose}
            b.AutoSize = True
            b.AutoSizeMode = AutoSizeMode.GrowAndShrink
            ' Only the minimum width is scaled; the padding and margins here stay in raw pixels.
            b.MinimumSize = New Size(CInt(80 * scale), 0)
            b.Padding = New Padding(8, 2, 8, 2)
            b.Margin = New Padding(6, 0, 0, 0)
        Next
        btnClose.Text = "Close"
        btnClose.DialogResult = DialogResult.Cancel
        Me.CancelButton = btnClose

        ' With right-to-left flow, btnClose is added first and so sits at the far right, with
        ' btnPrimary to its left.
        Dim buttons As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .WrapContents = False, .Anchor = AnchorStyles.Right, .Margin = Padding.Empty}
        buttons.Controls.AddRange({btnClose, btnPrimary})

        Dim buttonBar As New TableLayoutPanel() With {.ColumnCount = 2, .RowCount = 1, .AutoSize = True, .Width = ContentWidth, .Anchor = AnchorStyles.Left Or AnchorStyles.Right, .Margin = New Padding(0, 4, 0, 0)}
        ' The first column takes all leftover width, which keeps lnkBuy at the left while the
        ' auto-sized second column holds the buttons.
        buttonBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        buttonBar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        buttonBar.Controls.Add(lnkBuy, 0, 0)
        buttonBar.Controls.Add(buttons, 1, 0)

        ' Current version, plus update offer / offline notice when applicable.
        Dim versionLabel As New LinkLabel() With {
            .AutoSize = True,
            .ForeColor = SystemColors.GrayText,
            .Margin = New Padding(0, 8, 0, 0),
            .Text = "Version " & UpdateChecker.InstalledVersion()}
        Dim available As String = UpdateChecker.AvailableVersion()
        If available IsNot Nothing Then
            Dim linkText As String = "Download version " & available
            versionLabel.Text &= " - " & linkText
            ' Only the appended tail is clickable: if the full text is 40 characters and linkText
            ' is 20, the link covers characters 20 through 39.
            versionLabel.LinkArea = New LinkArea(versionLabel.Text.Length - linkText.Length, linkText.Length)
            AddHandler versionLabel.LinkClicked, Sub(s2, e2) UpdateChecker.OpenDownloadPage()
        Else
            ' An empty link area turns the LinkLabel into plain grey text with nothing clickable.
            versionLabel.LinkArea = New LinkArea(0, 0)
        End If

        Dim content As New TableLayoutPanel() With {.ColumnCount = 1, .AutoSize = True, .Margin = Padding.Empty}
        content.Controls.AddRange({lblHeading, lblDetails, txtKey, lblStatus, buttonBar, versionLabel})
        Me.Controls.Add(content)

        ShowState()

        ' An offline notice raised this dialog and is shown instead of the state status.
        Dim note As String = LicenseManager.TakeNotice()
        ' The notice is shown as an error after ShowState, since ShowState never touches
        ' lblStatus.
        If note IsNot Nothing Then SetStatus(note, True)
    End Sub

    ''' <summary>
    ''' Selects texts, key field editability, lnkBuy visibility, and default/focused control for the
    ''' current license state; lblStatus is left unchanged.
    ''' </summary>
    Private Sub ShowState()
        If LicenseManager.IsLicensed() Then
            lblHeading.Text = "Best Link Manager is activated"
            lblDetails.Text = "This computer is using the license key below. To move the license to another computer, deactivate it here first."
            txtKey.Text = LicenseManager.LicensedKey()
            txtKey.ReadOnly = True
            btnPrimary.Text = "Deactivate This Computer"
            lnkBuy.Visible = False
            Me.AcceptButton = btnClose
            Me.ActiveControl = btnClose
        Else
            lblHeading.Text = "Activate Best Link Manager"
            lblDetails.Text = "Enter the license key from your purchase email (XXXX-XXXX-XXXX-XXXX). An internet connection is needed to activate."
            txtKey.Text = ""
            txtKey.ReadOnly = False
            btnPrimary.Text = "Activate"
            lnkBuy.Visible = True
            Me.AcceptButton = btnPrimary
            Me.ActiveControl = txtKey
        End If
    End Sub

    Private Sub SetStatus(ByVal message As String, ByVal isError As Boolean)
        lblStatus.ForeColor = If(isError, System.Drawing.Color.Firebrick, System.Drawing.Color.DarkGreen)
        lblStatus.Text = message
    End Sub

    ''' <summary>Reduces a user-typed key to the canonical XXXX-XXXX-XXXX-XXXX form, or Nothing if malformed.</summary>
    Private Shared Function NormalizeKey(ByVal input As String) As String
        ' Null counts as empty, and only ASCII letters and digits are kept, e.g. "abcd
        ' 1234_efgh-5678" becomes "ABCD1234EFGH5678" and is then returned as
        ' "ABCD-1234-EFGH-5678"; any count other than 16 yields Nothing.
        Dim letters As String = Regex.Replace(If(input, ""), "[^A-Za-z0-9]", "").ToUpperInvariant()
        If letters.Length <> 16 Then Return Nothing
        Return String.Join("-", letters.Substring(0, 4), letters.Substring(4, 4), letters.Substring(8, 4), letters.Substring(12, 4))
    End Function

    Private Sub lnkBuy_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnkBuy.LinkClicked
        Try
            Process.Start("https://shop.example/pricing")
        Catch ex As Exception
            ' If the browser cannot be launched, the address is shown as a normal, non-error
            ' status message instead.
            SetStatus("Visit https://shop.example/pricing to buy a license.", False)
        End Try
    End Sub

    Private Async Sub btnPrimary_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrimary.Click
        ' The license state at click time decides every branch below: confirmation, key
        ' validation, progress text and which LicenseManager call runs.
        Dim deactivating As Boolean = LicenseManager.IsLicensed()
        If deactivating Then
            If MessageBox.Show(Me, "Deactivate Best Link Manager on this computer?" & vbCrLf & vbCrLf _
                   & "You can activate it again here or on another computer with the same key.",
                   "Deactivate", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then Return
        End If

        ' Normalize the key before disabling, so disabling/enabling the window can
        ' safely move the focus.
        Dim key As String = Nothing
        If Not deactivating Then
            key = NormalizeKey(txtKey.Text)
            If key Is Nothing Then
                SetStatus("License keys have 16 letters and numbers, like ABCD-1234-EFGH-5678.", True)
                txtKey.Focus()
                Return
            End If
            ' Writing back the canonical form shows the user exactly what is being sent.
            txtKey.Text = key
        End If

        ' Both buttons stay disabled while the call is awaited, so the handler cannot be
        ' re-entered and the dialog's buttons do nothing mid-request.
        btnPrimary.Enabled = False
        btnClose.Enabled = False
        Me.UseWaitCursor = True
        SetStatus(If(deactivating, "Deactivating...", "Activating..."), False)
        Try
            ' The If operator evaluates only the chosen branch, so only one of the two async calls
            ' is started.
            Dim result As LicenseResult = If(deactivating, Await LicenseManager.DeactivateAsync(), Await LicenseManager.ActivateAsync(key))
            If result.Success Then
                ' ShowState flips the layout to the new state first; the following SetStatus then
                ' places the server's message in the unchanged status line.
                ShowState()
                SetStatus(result.Message, False)
                If Not deactivating Then
                    ' Let a keyboard user dismiss the dialog.
                    btnClose.Focus()
                    Me.AcceptButton = btnClose
                End If
            Else
                SetStatus(result.Message, True)
            End If
        Catch ex As Exception
            ' Exceptions from the awaited calls land here and are shown with their message instead
            ' of escaping the async handler.
            SetStatus("Something went wrong: " & ex.Message, True)
        Finally
            ' Re-enabling in Finally restores the buttons on success, failure and exception alike.
            btnPrimary.Enabled = True
            btnClose.Enabled = True
            Me.UseWaitCursor = False
        End Try
    End Sub
End Class

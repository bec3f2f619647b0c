' Ribbon button handlers that each forward a click to a matching method on the add-in instance
' through the shared Run wrapper. Run first checks the licence, then runs the command inside a
' scope opened by ExcelCallFilter.Install. Only exceptions that ThisAddIn.IsExcelBusy recognises
' are caught, and the busy notice is shown after that scope has closed. Run then calls the update
' check. The licence button alone skips Run and opens its dialog directly.
Imports Microsoft.Office.Tools.Ribbon

Public Class Ribbon1

    Private Sub Ribbon1_Load(ByVal sender As System.Object, ByVal e As RibbonUIEventArgs) Handles MyBase.Load

    End Sub

    ' Runs a link command after the licence check, reporting when Excel is busy.
    Private Shared Sub Run(ByVal command As Action)
        ' When the check fails, Run returns before the filter is installed, the command runs or
        ' the update check happens, so an unlicensed click does nothing further here.
        If Not LicenseManager.EnsureLicensed() Then Return
        ' The flag carries the busy result out of the Using block, so ShowExcelBusy is called only
        ' after the object returned by Install has been disposed.
        Dim busy As Boolean = False
        Using ExcelCallFilter.Install()
            Try
                command.Invoke()
            Catch ex As Exception When ThisAddIn.IsExcelBusy(ex)
                busy = True
            End Try
        End Using
        If busy Then ThisAddIn.ShowExcelBusy()
        ' This is reached after every licensed command that either completes or fails with a busy
        ' exception, and after the busy notice when there is one.
        UpdateChecker.NotifyIfAvailable()
    End Sub

    Private Sub InsertButton_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles InsertButton.Click
        ' Each handler passes a method of the add-in instance as an Action, so every ribbon
        ' command gets the same licence, filter and busy handling from Run.
        Run(AddressOf Globals.ThisAddIn.InsertLinkButtonClick)
    End Sub

    Private Sub Update_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles Update.Click
        Run(AddressOf Globals.ThisAddIn.UpdateLinkButtonClick)
    End Sub

    Private Sub UpdateAll_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles UpdateAll.Click
        Run(AddressOf Globals.ThisAddIn.UpdateAllButtonClick)
    End Sub

    Private Sub Clear_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles Clear.Click
        Run(AddressOf Globals.ThisAddIn.ClearLinkButtonClick)
    End Sub

    Private Sub ClearAll_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ClearAll.Click
        Run(AddressOf Globals.ThisAddIn.ClearAllButtonClick)
    End Sub

    Private Sub ChangeWorkbook_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ChangeWorkbook.Click
        Run(AddressOf Globals.ThisAddIn.ChangeWorkbookButtonClick)
    End Sub

    Private Sub HighlightAll_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles HighlightAll.Click
        Run(AddressOf Globals.ThisAddIn.HighlightAllButtonClick)
    End Sub

    Private Sub UnhighlightAll_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles UnhighlightAll.Click
        Run(AddressOf Globals.ThisAddIn.UnhighlightAllButtonClick)
    End Sub

    Private Sub Break_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles Break.Click
        Run(AddressOf Globals.ThisAddIn.BreakButtonClick)
    End Sub

    Private Sub ConvertOleLinks_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ConvertOleLinks.Click
        Run(AddressOf Globals.ThisAddIn.ConvertOleLinksButtonClick)
    End Sub

    Private Sub ToLowercase_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToLowercase.Click
        Run(AddressOf Globals.ThisAddIn.LowercaseButtonClick)
    End Sub

    Private Sub ToUppercase_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToUppercase.Click
        Run(AddressOf Globals.ThisAddIn.UppercaseButtonClick)
    End Sub

    Private Sub ToTitleCase_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToTitleCase.Click
        Run(AddressOf Globals.ThisAddIn.TitleCaseButtonClick)
    End Sub

    Private Sub ToSentenceCase_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToSentenceCase.Click
        Run(AddressOf Globals.ThisAddIn.SentenceCaseButtonClick)
    End Sub

    Private Sub ToOriginalCase_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToOriginalCase.Click
        Run(AddressOf Globals.ThisAddIn.OriginalCaseButtonClick)
    End Sub

    Private Sub ToLongDate_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToLongDate.Click
        Run(AddressOf Globals.ThisAddIn.LongDateButtonClick)
    End Sub

    Private Sub ToShortDate_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToShortDate.Click
        Run(AddressOf Globals.ThisAddIn.ShortDateButtonClick)
    End Sub

    Private Sub ToOriginalColor_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToOriginalColor.Click
        ' The original-colour button maps to AutomaticColorButtonClick, so the handler name and
        ' the target name differ here.
        Run(AddressOf Globals.ThisAddIn.AutomaticColorButtonClick)
    End Sub

    Private Sub ToGrayscale_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToGrayscale.Click
        Run(AddressOf Globals.ThisAddIn.GrayscaleButtonClick)
    End Sub

    Private Sub ToBlackWhite_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToBlackWhite.Click
        Run(AddressOf Globals.ThisAddIn.BlackAndWhiteButtonClick)
    End Sub

    Private Sub ToWatermark_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles ToWatermark.Click
        Run(AddressOf Globals.ThisAddIn.WatermarkButtonClick)
    End Sub

    Private Sub LicenseButton_Click(ByVal sender As System.Object, ByVal e As RibbonControlEventArgs) Handles LicenseButton.Click
        ' This handler does not go through Run, so the licence form opens regardless of licence
        ' state. Using disposes the form once the modal ShowDialog call returns.
        Using frm As New LicenseForm()
            frm.ShowDialog()
        End Using
    End Sub

End Class

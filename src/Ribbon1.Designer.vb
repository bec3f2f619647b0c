Partial Class Ribbon1
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Ribbon1))
        Me.Tab1 = Me.Factory.CreateRibbonTab
        Me.All = Me.Factory.CreateRibbonGroup
        Me.InsertButton = Me.Factory.CreateRibbonButton
        Me.Update = Me.Factory.CreateRibbonButton
        Me.UpdateAll = Me.Factory.CreateRibbonButton
        Me.Clear = Me.Factory.CreateRibbonButton
        Me.ClearAll = Me.Factory.CreateRibbonButton
        Me.ChangeWorkbook = Me.Factory.CreateRibbonButton
        Me.HighlightAll = Me.Factory.CreateRibbonButton
        Me.UnhighlightAll = Me.Factory.CreateRibbonButton
        Me.Break = Me.Factory.CreateRibbonButton
        Me.ConvertOleLinks = Me.Factory.CreateRibbonButton
        Me.TextLinks = Me.Factory.CreateRibbonGroup
        Me.ToLowercase = Me.Factory.CreateRibbonButton
        Me.ToUppercase = Me.Factory.CreateRibbonButton
        Me.ToTitleCase = Me.Factory.CreateRibbonButton
        Me.ToSentenceCase = Me.Factory.CreateRibbonButton
        Me.ToOriginalCase = Me.Factory.CreateRibbonButton
        Me.ToLongDate = Me.Factory.CreateRibbonButton
        Me.ToShortDate = Me.Factory.CreateRibbonButton
        Me.PictureTableLinks = Me.Factory.CreateRibbonGroup
        Me.ToOriginalColor = Me.Factory.CreateRibbonButton
        Me.ToGrayscale = Me.Factory.CreateRibbonButton
        Me.ToBlackWhite = Me.Factory.CreateRibbonButton
        Me.ToWatermark = Me.Factory.CreateRibbonButton
        Me.LicenseGroup = Me.Factory.CreateRibbonGroup
        Me.LicenseButton = Me.Factory.CreateRibbonButton
        Me.Tab1.SuspendLayout()
        Me.All.SuspendLayout()
        Me.TextLinks.SuspendLayout()
        Me.PictureTableLinks.SuspendLayout()
        Me.LicenseGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tab1
        '
        Me.Tab1.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.Tab1.Groups.Add(Me.All)
        Me.Tab1.Groups.Add(Me.TextLinks)
        Me.Tab1.Groups.Add(Me.PictureTableLinks)
        Me.Tab1.Groups.Add(Me.LicenseGroup)
        Me.Tab1.Label = "Links"
        Me.Tab1.Name = "Tab1"
        '
        'All
        '
        Me.All.Items.Add(Me.InsertButton)
        Me.All.Items.Add(Me.Update)
        Me.All.Items.Add(Me.UpdateAll)
        Me.All.Items.Add(Me.Clear)
        Me.All.Items.Add(Me.ClearAll)
        Me.All.Items.Add(Me.ChangeWorkbook)
        Me.All.Items.Add(Me.HighlightAll)
        Me.All.Items.Add(Me.UnhighlightAll)
        Me.All.Items.Add(Me.Break)
        Me.All.Items.Add(Me.ConvertOleLinks)
        Me.All.Label = "All Links"
        Me.All.Name = "All"
        '
        'InsertButton
        '
        Me.InsertButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.InsertButton.Image = CType(resources.GetObject("InsertButton.Image"), System.Drawing.Image)
        Me.InsertButton.Label = " Insert"
        Me.InsertButton.Name = "InsertButton"
        Me.InsertButton.ShowImage = True
        '
        'Update
        '
        Me.Update.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.Update.OfficeImageId = "Refresh"
        Me.Update.Label = "Update Selected"
        Me.Update.Name = "Update"
        Me.Update.ShowImage = True
        '
        'UpdateAll
        '
        Me.UpdateAll.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.UpdateAll.OfficeImageId = "RefreshAll"
        Me.UpdateAll.Label = "Update All"
        Me.UpdateAll.Name = "UpdateAll"
        Me.UpdateAll.ShowImage = True
        '
        'Clear
        '
        Me.Clear.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.Clear.Image = CType(resources.GetObject("Clear.Image"), System.Drawing.Image)
        Me.Clear.Label = "Reset Selected"
        Me.Clear.Name = "Clear"
        Me.Clear.ShowImage = True
        '
        'ClearAll
        '
        Me.ClearAll.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ClearAll.Image = CType(resources.GetObject("ClearAll.Image"), System.Drawing.Image)
        Me.ClearAll.Label = "Reset All"
        Me.ClearAll.Name = "ClearAll"
        Me.ClearAll.ShowImage = True
        '
        'ChangeWorkbook
        '
        Me.ChangeWorkbook.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ChangeWorkbook.OfficeImageId = "UpgradeWorkbook"
        Me.ChangeWorkbook.Label = "Change Workbook"
        Me.ChangeWorkbook.Name = "ChangeWorkbook"
        Me.ChangeWorkbook.ShowImage = True
        '
        'HighlightAll
        '
        Me.HighlightAll.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.HighlightAll.Image = CType(resources.GetObject("HighlightAll.Image"), System.Drawing.Image)
        Me.HighlightAll.Label = "Highlight All"
        Me.HighlightAll.Name = "HighlightAll"
        Me.HighlightAll.ShowImage = True
        '
        'UnhighlightAll
        '
        Me.UnhighlightAll.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.UnhighlightAll.Image = CType(resources.GetObject("UnhighlightAll.Image"), System.Drawing.Image)
        Me.UnhighlightAll.Label = "Unhighlight All"
        Me.UnhighlightAll.Name = "UnhighlightAll"
        Me.UnhighlightAll.ShowImage = True
        '
        'Break
        '
        Me.Break.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.Break.OfficeImageId = "HyperlinkRemove"
        Me.Break.Label = "Break Selected"
        Me.Break.Name = "Break"
        Me.Break.ShowImage = True
        '
        'ConvertOleLinks
        '
        Me.ConvertOleLinks.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ConvertOleLinks.Image = CType(resources.GetObject("ConvertOleLinks.Image"), System.Drawing.Image)
        Me.ConvertOleLinks.Label = "Convert OLE Links"
        Me.ConvertOleLinks.Name = "ConvertOleLinks"
        Me.ConvertOleLinks.ShowImage = True
        '
        'TextLinks
        '
        Me.TextLinks.Items.Add(Me.ToLowercase)
        Me.TextLinks.Items.Add(Me.ToUppercase)
        Me.TextLinks.Items.Add(Me.ToTitleCase)
        Me.TextLinks.Items.Add(Me.ToSentenceCase)
        Me.TextLinks.Items.Add(Me.ToOriginalCase)
        Me.TextLinks.Items.Add(Me.ToLongDate)
        Me.TextLinks.Items.Add(Me.ToShortDate)
        Me.TextLinks.Label = "Text Link Effects"
        Me.TextLinks.Name = "TextLinks"
        '
        'ToLowercase
        '
        Me.ToLowercase.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToLowercase.Image = CType(resources.GetObject("ToLowercase.Image"), System.Drawing.Image)
        Me.ToLowercase.Label = "lower case"
        Me.ToLowercase.Name = "ToLowercase"
        Me.ToLowercase.ShowImage = True
        '
        'ToUppercase
        '
        Me.ToUppercase.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToUppercase.Image = CType(resources.GetObject("ToUppercase.Image"), System.Drawing.Image)
        Me.ToUppercase.Label = "UPPER CASE"
        Me.ToUppercase.Name = "ToUppercase"
        Me.ToUppercase.ShowImage = True
        '
        'ToTitleCase
        '
        Me.ToTitleCase.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToTitleCase.Image = CType(resources.GetObject("ToTitleCase.Image"), System.Drawing.Image)
        Me.ToTitleCase.Label = "Title Case"
        Me.ToTitleCase.Name = "ToTitleCase"
        Me.ToTitleCase.ShowImage = True
        '
        'ToSentenceCase
        '
        Me.ToSentenceCase.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToSentenceCase.Image = CType(resources.GetObject("ToSentenceCase.Image"), System.Drawing.Image)
        Me.ToSentenceCase.Label = "Sentence case"
        Me.ToSentenceCase.Name = "ToSentenceCase"
        Me.ToSentenceCase.ShowImage = True
        '
        'ToOriginalCase
        '
        Me.ToOriginalCase.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToOriginalCase.Image = CType(resources.GetObject("ToOriginalCase.Image"), System.Drawing.Image)
        Me.ToOriginalCase.Label = "OrIgInAl CaSe"
        Me.ToOriginalCase.Name = "ToOriginalCase"
        Me.ToOriginalCase.ShowImage = True
        '
        'ToLongDate
        '
        Me.ToLongDate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToLongDate.Image = CType(resources.GetObject("ToLongDate.Image"), System.Drawing.Image)
        Me.ToLongDate.Label = "Long Date"
        Me.ToLongDate.Name = "ToLongDate"
        Me.ToLongDate.ShowImage = True
        '
        'ToShortDate
        '
        Me.ToShortDate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToShortDate.Image = CType(resources.GetObject("ToShortDate.Image"), System.Drawing.Image)
        Me.ToShortDate.Label = "Short Date"
        Me.ToShortDate.Name = "ToShortDate"
        Me.ToShortDate.ShowImage = True
        '
        'PictureTableLinks
        '
        Me.PictureTableLinks.Items.Add(Me.ToOriginalColor)
        Me.PictureTableLinks.Items.Add(Me.ToGrayscale)
        Me.PictureTableLinks.Items.Add(Me.ToBlackWhite)
        Me.PictureTableLinks.Items.Add(Me.ToWatermark)
        Me.PictureTableLinks.Label = "Picture/Table Link Effects"
        Me.PictureTableLinks.Name = "PictureTableLinks"
        '
        'ToOriginalColor
        '
        Me.ToOriginalColor.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToOriginalColor.OfficeImageId = "PictureRecolorAutomatic"
        Me.ToOriginalColor.Label = "Original"
        Me.ToOriginalColor.Name = "ToOriginalColor"
        Me.ToOriginalColor.ShowImage = True
        '
        'ToGrayscale
        '
        Me.ToGrayscale.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToGrayscale.OfficeImageId = "PictureRecolorGrayscale"
        Me.ToGrayscale.Label = "Gray Scale"
        Me.ToGrayscale.Name = "ToGrayscale"
        Me.ToGrayscale.ShowImage = True
        '
        'ToBlackWhite
        '
        Me.ToBlackWhite.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToBlackWhite.OfficeImageId = "PictureRecolorBlackAndWhite"
        Me.ToBlackWhite.Label = "Black/ White"
        Me.ToBlackWhite.Name = "ToBlackWhite"
        Me.ToBlackWhite.ShowImage = True
        '
        'ToWatermark
        '
        Me.ToWatermark.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ToWatermark.OfficeImageId = "PictureRecolorWashout"
        Me.ToWatermark.Label = "Water mark"
        Me.ToWatermark.Name = "ToWatermark"
        Me.ToWatermark.ShowImage = True
        '
        'LicenseGroup
        '
        Me.LicenseGroup.Items.Add(Me.LicenseButton)
        Me.LicenseGroup.Label = "License"
        Me.LicenseGroup.Name = "LicenseGroup"
        '
        'LicenseButton
        '
        Me.LicenseButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.LicenseButton.OfficeImageId = "FileDocumentEncrypt"
        Me.LicenseButton.Label = "License"
        Me.LicenseButton.Name = "LicenseButton"
        Me.LicenseButton.ShowImage = True
        '
        'Ribbon1
        '
        Me.Name = "Ribbon1"
        Me.RibbonType = "Microsoft.Word.Document"
        Me.Tabs.Add(Me.Tab1)
        Me.Tab1.ResumeLayout(False)
        Me.Tab1.PerformLayout()
        Me.All.ResumeLayout(False)
        Me.All.PerformLayout()
        Me.TextLinks.ResumeLayout(False)
        Me.TextLinks.PerformLayout()
        Me.PictureTableLinks.ResumeLayout(False)
        Me.PictureTableLinks.PerformLayout()
        Me.LicenseGroup.ResumeLayout(False)
        Me.LicenseGroup.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Tab1 As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents All As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents InsertButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Update As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents UpdateAll As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Clear As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents TextLinks As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents PictureTableLinks As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ClearAll As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ChangeWorkbook As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents HighlightAll As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents UnhighlightAll As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Break As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ConvertOleLinks As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToLowercase As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToUppercase As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToTitleCase As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToSentenceCase As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToOriginalCase As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToLongDate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToShortDate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToOriginalColor As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToGrayscale As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToBlackWhite As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToWatermark As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents LicenseGroup As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents LicenseButton As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class


Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports System.Text
Imports Microsoft.Office.Core
Imports System.Windows.Forms


Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Private WithEvents app As Word.Application

    Private WithEvents InsertButton As Microsoft.Office.Tools.Ribbon.RibbonButton

#Region "Document Actions"
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        ' Turns on double clicking to go to the Excel cell
        app = Globals.ThisAddIn.Application

        ' Check licence status in the background
        LicenseManager.CheckInBackground()
        ' Check update status in the background
        UpdateChecker.CheckInBackground()

    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
    End Sub

    ''' <summary>
    ''' Used as an exception filter in "When Not IsExcelBusy(ex)" clauses. Those catch blocks
    ''' swallow every other error but let busy errors propagate to the caller. Any exception that is
    ''' not a COMException returns False.
    ''' </summary>
    Friend Shared Function IsExcelBusy(ex As Exception) As Boolean
        Dim com = TryCast(ex, System.Runtime.InteropServices.COMException)
        If com Is Nothing Then Return False
        Select Case com.ErrorCode
            Case &H80010001, &H8001010A, &H800AC472 ' call rejected, server busy, Excel busy
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function EnsureDocumentSaved() As Boolean
        ' An unsaved document has an empty Path.
        If Len(app.ActiveDocument.Path) > 0 Then Return True
        MessageBox.Show("Please save this Word document first." & vbCrLf & vbCrLf & "Links remember where the workbook is relative to the document, so the document needs a location.", "Best Link Manager", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    Friend Shared Sub ShowExcelBusy()
        MessageBox.Show("Excel is busy, probably because a cell is still being edited." & vbCrLf & vbCrLf & "Press Enter or Esc in Excel, then try again.", "Best Link Manager", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

#Region "Double-click to go to link"
    Private Sub app_WindowBeforeDoubleClick(Sel As Selection, ByRef Cancel As Boolean) Handles app.WindowBeforeDoubleClick

        Dim cc As Word.ContentControl
        cc = Me.FindContentControlAtSelection(TargetRange:=Sel.Range)

        If cc Is Nothing Then Exit Sub

        If Not LicenseManager.IsLicensed Then Exit Sub

        ' Get the source cell in Excel. A moved workbook or a deleted name raises an error, which
        ' is shown rather than left to escape Word's event.
        Dim ExcelCell As Object = Nothing
        Try
            ExcelCell = Me.GetSourceExcelRange(cc)
        Catch ex As Exception
            MessageBox.Show("Could not jump to the linked cell in Excel:" & vbCrLf & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End Try

        If ExcelCell Is Nothing Then
            Exit Sub
        Else
            ' Cancel is set only when a source cell is found. Any other double-click, including
            ' one by an unlicensed user, keeps Word's normal behaviour.
            Cancel = True
            Try
                Dim ExcelApp As Object = ExcelCell.Application
                Dim ws As Object = ExcelCell.Worksheet
                Dim ExcelWorkbook As Object = ws.Parent
                ExcelApp.Visible = True
                ' The workbook is activated, then the sheet, then the cell is selected. Select
                ' fails on a range whose sheet is not active.
                ExcelWorkbook.Activate()
                ws.Activate()
                ExcelCell.Select()
                ' Bring Excel to the foreground
                Try
                    ' A failure to raise the window is ignored, because the cell is already
                    ' selected.
                    AppActivate(ExcelApp.Caption)
                Catch ex As Exception
                End Try
            Catch ex As Exception
                MessageBox.Show("Could not jump to the linked cell in Excel:" & vbCrLf & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        End If

    End Sub
#End Region

#Region "Linking"

    Public Sub InsertLinkButtonClick()
        ' Prompt user to make a new link, or select an existing one.

        If Not EnsureDocumentSaved() Then Exit Sub

        Dim ExcelApp As Object = Nothing
        Dim TargetWorkbook As Object = Nothing
        Dim openWorkbooks As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Try
            ' GetActiveObject throws when Excel is not running. ExcelApp then stays Nothing, no
            ' workbooks are listed, and the file picker is used.
            ExcelApp = Marshal.GetActiveObject("Excel.Application")
        Catch ex As Exception
            ExcelApp = Nothing
        End Try

        ' Build a cache of open workbooks keyed by normalized local path.
        ' This prevents out-of-scope named ranges and avoids re-opening the same file.
        If Not ExcelApp Is Nothing Then
            Try
                For Each wb In ExcelApp.Workbooks
                    ' Keyed by the resolved local path, so a workbook that Excel opened from a
                    ' OneDrive URL matches the local path the picker returns.
                    openWorkbooks(ResolveCloudPathToLocal(wb.FullName)) = wb
                Next
            Catch ex As Exception When Not IsExcelBusy(ex)
            End Try
        End If

        ' Use the active workbook if its selection is a named range
        Dim ExcelWorkBook As Object = Nothing
        If Not ExcelApp Is Nothing Then
            Try
                ExcelWorkBook = ExcelApp.ActiveWorkBook
                If Not ExcelWorkBook Is Nothing Then
                    ' Only an exact named-range selection skips the rest of the flow. Any other
                    ' selection falls through to the one-workbook case or the picker.
                    If FindSelectedNamedRange(ExcelWorkBook) = "" Then
                        ExcelWorkBook = Nothing
                    End If
                End If
            Catch ex As Exception When Not IsExcelBusy(ex)
                ExcelWorkBook = Nothing
            End Try
        End If

        If Not ExcelWorkBook Is Nothing Then

            ' the active workbook has a named range selected
            InsertLink(ExcelWorkBook, ExcelWorkBook.Application)

        Else

            ' Determine the active Excel workbook
            Dim ActiveTarget As String = ""

            ' With exactly one workbook open, that workbook is used even when its selection is not
            ' a named range.
            If openWorkbooks.Count = 1 Then
                ' If there is only one workbook open, use it
                TargetWorkbook = openWorkbooks.Values(0)
                ExcelApp = TargetWorkbook.Application
                Me.InsertLink(TargetWorkbook, ExcelApp)
            Else
                ' If there are no open workbooks or multiple open workbooks, show the file picker
                ActiveTarget = GetActiveDocumentLocalPath()
                ' A trailing backslash makes the picker open inside that folder.
                If Not ActiveTarget.EndsWith("\") Then
                    ActiveTarget = ActiveTarget & "\"
                End If
                app.Activate()

                With app.FileDialog(MsoFileDialogType.msoFileDialogFilePicker)
                    .InitialFileName = ActiveTarget ' Set the initial directory
                    .Title = "Select Excel File"
                    .Filters.Add("Excel Files", "*.xlsx; *.xlsm", 1) ' Only show Excel files
                    .AllowMultiSelect = False ' Allow only one file selection

                    ' Show the dialog and process the selection
                    If .Show = -1 Then ' -1 means the user clicked OK
                        If .SelectedItems.Count > 0 Then
                            ActiveTarget = .SelectedItems(1)
                            ActiveTarget = ResolveCloudPathToLocal(ActiveTarget)

                            ' Validate the selected file
                            If String.IsNullOrWhiteSpace(ActiveTarget) OrElse Not File.Exists(ActiveTarget) Then
                                MessageBox.Show("Invalid file selection. Please select a valid Excel file.")
                                Exit Sub
                            End If

                            ' Build a dictionary of open workbooks if not already done
                            If ExcelApp IsNot Nothing Then
                                ' Re-read after the dialog, so the open-workbook check reflects
                                ' Excel at the moment of the choice.
                                openWorkbooks.Clear()
                                Try
                                    For Each wb In ExcelApp.Workbooks
                                        openWorkbooks(ResolveCloudPathToLocal(wb.FullName)) = wb
                                    Next
                                Catch ex As Exception When Not IsExcelBusy(ex)
                                End Try
                            End If

                            ' Check if the file is already open in Excel
                            If openWorkbooks.ContainsKey(ActiveTarget) Then
                                TargetWorkbook = openWorkbooks(ActiveTarget)
                                ExcelApp = TargetWorkbook.Application
                            Else
                                ' If the file is not open, open it
                                If ExcelApp Is Nothing Then
                                    ' Without a running Excel, a new instance is started and
                                    ' shown. The opened workbook stays open afterwards.
                                    ExcelApp = New Microsoft.Office.Interop.Excel.Application
                                End If
                                ExcelApp.Visible = True
                                TargetWorkbook = ExcelApp.Workbooks.Open(ActiveTarget)
                            End If

                            ' Insert the link using the resolved workbook
                            Me.InsertLink(TargetWorkbook, ExcelApp)
                        End If
                    Else
                        MessageBox.Show("No file selected. Please select an Excel file.")
                    End If
                End With
            End If
        End If
    End Sub

    Public Sub InsertLink(Workbook As Object, ExcelApp As Object)
        ' The chosen range comes as "Total:Workbook", "Sheet1!Total:Sheet1" or
        ' "'Sheet1'!Total:Sheet1"; the link's title keeps the bare name. "" means nothing was chosen.
        Dim NameAndScope As String = Me.GetSelectedNamedRange(Workbook)
        If NameAndScope = "" Then Exit Sub
        Dim Parts As String() = Strings.Split(NameAndScope, ":")
        Me.AddLinkControl(app.Selection.Range, Workbook, Parts(0).Substring(Parts(0).LastIndexOf("!") + 1), Parts(1))
    End Sub

    ''' <summary>
    ''' Puts a link to the named range at Target, titled name:scope:relative path. One cell gives a
    ''' text control with the cell's text, several cells a picture control with a picture of them.
    ''' </summary>
    Private Sub AddLinkControl(Target As Word.Range, Workbook As Object, RangeName As String, Scope As String)
        Dim SourceRange As Object = Me.GetNamedRange(Workbook, RangeName, Scope)
        Dim LinkType As WdContentControlType = If(Me.IsRangeMultiCell(SourceRange), WdContentControlType.wdContentControlPicture, WdContentControlType.wdContentControlText)
        Dim cc As Word.ContentControl = app.ActiveDocument.ContentControls.Add(LinkType, Target)
        cc.Title = RangeName & ":" & Scope & ":" & Me.GetRelativePath(Me.GetActiveDocumentLocalPath(), Me.ResolveCloudPathToLocal(Workbook.FullName))
        Me.FillContentControl(cc, SourceRange)
    End Sub

    Public Function GetSelectedNamedRange(Workbook As Object) As String
        ' This function opens a dialog for the user to select a cell, then tries to find a range that contains that cell.

        ' Check if the workbook is active
        If Workbook Is Nothing OrElse Workbook.Windows.Count = 0 Then
            MessageBox.Show("The specified workbook is not active or has no active window.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If

        ' If the active selection is exactly a named range, then return its name
        Dim NameAndScope As String = Me.FindSelectedNamedRange(Workbook)
        ' FindSelectedNamedRange returns name:scope, while the chooser returns the
        ' ScopeNameAndScope form, so callers can receive either shape.
        If NameAndScope <> "" Then
            GetSelectedNamedRange = NameAndScope
            Exit Function
        End If

        ' If not, then call a form that lets the user select from the existing named ranges.
        Return Me.ChooseNamedRangeFromWorkbook(Workbook)

    End Function

    Public Function FindSelectedNamedRange(Workbook As Object) As String
        ' This function finds the name of the range that matches the selection

        ' Check if the workbook is active
        If Workbook Is Nothing OrElse Workbook.Windows.Count = 0 Then
            Return ""
        End If

        ' Get the selected cell from the Excel application
        Dim ThisCell As Object = Nothing
        Try
            ThisCell = Workbook.Application.Selection
            ' Verify the selection is on the requested workbook
            If ThisCell Is Nothing OrElse ThisCell.Worksheet.Parent.Name <> Workbook.Name Then
                Return ""
            End If
        Catch ex As Exception When Not IsExcelBusy(ex)
            Return ""
        End Try

        ' Find the named range whose address and worksheet match the selection
        For Each ExcelName In Workbook.Names
            Dim refersToRange As Object
            Try
                refersToRange = ExcelName.RefersToRange
                If refersToRange IsNot Nothing Then
                    ' Address carries no sheet name, so the worksheet is compared as well. Without
                    ' that, the same cell on another sheet would match. The name is returned as
                    ' Excel reports it, including any sheet prefix, followed by ":Workbook" or ":"
                    ' and the sheet name.
                    If ThisCell.Address = refersToRange.Address AndAlso ThisCell.Worksheet.Name = refersToRange.Worksheet.Name Then
                        Dim ParentType As String = ""
                        If TypeOf ExcelName.Parent Is Microsoft.Office.Interop.Excel.Workbook Then
                            ParentType = "Workbook"
                        ElseIf TypeOf ExcelName.Parent Is Microsoft.Office.Interop.Excel.Worksheet Then
                            ParentType = ExcelName.Parent.Name
                        End If
                        Return ExcelName.Name & ":" & ParentType
                    End If
                End If
            Catch ex As Exception When Not IsExcelBusy(ex)
                ' Ignore errors and continue with the next name
                Continue For
            End Try
        Next

        Return "" ' Return empty string if no matching name is found

    End Function

    Public Function ChooseNamedRangeFromWorkbook(Workbook As Object) As String
        ' Prompt the user to select a named range from the workbook. Return just the name, not the scope

        ' Load named ranges into a form to prompt the user
        Dim SelectForm As New SelectRangeForm
        Dim ParentType As String = ""
        Dim ShortName As String = ""

        For Each ExcelName In Workbook.Names
            If TypeOf ExcelName.Parent Is Microsoft.Office.Interop.Excel.Workbook Then
                ParentType = "Workbook"
            ElseIf TypeOf ExcelName.Parent Is Microsoft.Office.Interop.Excel.Worksheet Then
                ParentType = ExcelName.Parent.Name
            End If

            ' Excel reports sheet-scoped names with their sheet prefix, for example
            ' "Sheet1!Total". The list shows just "Total", with the scope after the colon.
            If ExcelName.Name.Contains("!") Then
                ShortName = ExcelName.Name.Substring(ExcelName.Name.IndexOf("!") + 1)
            Else
                ShortName = ExcelName.Name
            End If

            SelectForm.RangesListBox.Items.Add(ShortName & ":" & ParentType)

        Next

        ' Show the dialog -- need to activate the Word App because double-clicking in Excel steals the focus
        app.Activate()
        ' Cancelling the form and closing it without a choice both return "".
        If SelectForm.ShowDialog() = DialogResult.Cancel Then
            Return ""

        ElseIf SelectForm.SelectedRange Is Nothing Then
            Return ""

        Else
            ChooseNamedRangeFromWorkbook = ScopeNameAndScope(SelectForm.SelectedRange)

        End If

    End Function

    ''' <summary>
    ''' Example: "Total:Sheet1" becomes "'Sheet1'!Total:Sheet1", while "Total:Workbook" is returned
    ''' unchanged. Input without a colon is returned as is. For a sheet scope, anything after a
    ''' second colon is dropped.
    ''' </summary>
    Public Function ScopeNameAndScope(NameAndScope As String) As String
        ' Receives name + ":" + scope, returns full named range to paste onto the document
        Dim parts As String() = NameAndScope.Split(":"c)
        If parts.Length < 2 Then
            Return NameAndScope
        End If
        Dim rangeName As String = parts(0)
        Dim rangeScope As String = parts(1)

        If String.Equals(rangeScope, "Workbook", StringComparison.OrdinalIgnoreCase) Then
            Return NameAndScope
        End If

        Return $"'{rangeScope}'!{rangeName}:{rangeScope}"
    End Function

    ''' <summary>
    ''' Maps a OneDrive URL to the file under the local sync folder. For personal hosts the first
    ''' path segment is dropped: ".../abc123/Reports/Q1.xlsx" becomes
    ''' OneDriveConsumer\Reports\Q1.xlsx. Other hosts keep only what follows the first "Documents"
    ''' segment: ".../personal/x/Documents/Reports/Q1.xlsx" becomes
    ''' OneDriveCommercial\Reports\Q1.xlsx. Non-URLs, unparsable URLs and URLs with no existing
    ''' local match are returned unchanged, so callers can still receive a URL.
    ''' </summary>
    Public Function ResolveCloudPathToLocal(SelectedPath As String) As String
        If String.IsNullOrWhiteSpace(SelectedPath) Then Return SelectedPath

        If Not SelectedPath.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
           Not SelectedPath.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            Return SelectedPath
        End If

        Dim cloudUri As Uri
        If Not Uri.TryCreate(SelectedPath, UriKind.Absolute, cloudUri) Then Return SelectedPath

        Dim segments As String() = cloudUri.AbsolutePath.Split("/"c)
        Dim cleanSegments As New List(Of String)()
        For i As Integer = 0 To segments.Length - 1
            If segments(i).Length > 0 Then
                ' Segments are unescaped so that "%20" becomes a space and matches the folder name
                ' on disk.
                cleanSegments.Add(Uri.UnescapeDataString(segments(i)))
            End If
        Next

        Dim consumer As Boolean = cloudUri.Host.EndsWith("live.net", StringComparison.OrdinalIgnoreCase) OrElse
                                  cloudUri.Host.EndsWith("onedrive.live.com", StringComparison.OrdinalIgnoreCase)

        Dim relativeSegments As New List(Of String)()
        If consumer Then
            If cleanSegments.Count = 0 Then Return SelectedPath
            For i As Integer = 1 To cleanSegments.Count - 1
                relativeSegments.Add(cleanSegments(i))
            Next
        Else
            Dim documentsIndex As Integer = -1
            For i As Integer = 0 To cleanSegments.Count - 1
                If cleanSegments(i).Equals("Documents", StringComparison.OrdinalIgnoreCase) Then
                    documentsIndex = i

                    Exit For
                End If
            Next
            If documentsIndex < 0 Then Return SelectedPath
            For i As Integer = documentsIndex + 1 To cleanSegments.Count - 1
                relativeSegments.Add(cleanSegments(i))
            Next
            If relativeSegments.Count = 0 Then Return SelectedPath
        End If

        Dim candidateRoots As New List(Of String)()
        ' The account-specific variable is tried before the generic "OneDrive" one. The first root
        ' under which the file or folder exists wins.
        Dim envVars() As String = If(consumer,
                                     {"OneDriveConsumer", "OneDrive"},
                                     {"OneDriveCommercial", "OneDrive"})
        For Each varName In envVars
            Dim root As String = Environment.GetEnvironmentVariable(varName)
            If Not String.IsNullOrEmpty(root) AndAlso Not candidateRoots.Contains(root) Then
                candidateRoots.Add(root)
            End If
        Next

        For Each root In candidateRoots
            Dim localPath As String = root
            For Each seg In relativeSegments
                localPath = Path.Combine(localPath, seg)
            Next
            If File.Exists(localPath) OrElse Directory.Exists(localPath) Then Return localPath
        Next

        Return SelectedPath
    End Function

    Public Function GetActiveDocumentLocalPath() As String
        ' A document opened from OneDrive reports a URL as its Path. Resolving it lets relative
        ' paths be computed against local workbook paths.
        Return ResolveCloudPathToLocal(app.ActiveDocument.Path)
    End Function

    ''' <summary>
    ''' Both paths are split on "\" and compared part by part. Example: base "C:\Docs\Reports" and
    ''' target "C:\Docs\Data\Book.xlsx" share "C:" and "Docs". That gives one "..\" for "Reports",
    ''' then "Data\Book.xlsx", so the result is "..\Data\Book.xlsx". A target directly in the base
    ''' folder gives just "Book.xlsx".
    ''' </summary>
    Public Function GetRelativePath(ByVal BasePath As String, ByVal TargetPath As String) As String
        ' Returns TargetPath relative to BasePath

        ' Remove trailing backslashes
        If Strings.Right(BasePath, 1) = "\" Then BasePath = Strings.Left(BasePath, Strings.Len(BasePath) - 1)
        If Strings.Right(TargetPath, 1) = "\" Then TargetPath = Strings.Left(TargetPath, Strings.Len(TargetPath) - 1)

        Dim BaseNames As String()
        Dim TargetNames As String()
        Dim Pos As Long
        Dim EndCommonPath As Long
        Dim ParentPath As String

        ' Split the base and target paths to compare their directory names
        BaseNames = Strings.Split(BasePath, "\")
        TargetNames = Strings.Split(TargetPath, "\")

        ' Find where the common part ends
        For Pos = LBound(BaseNames) To UBound(BaseNames)
            If Pos > UBound(TargetNames) Or BaseNames(Pos) <> TargetNames(Pos) Then
                Exit For
            End If
        Next Pos

        ' Pos is now the number of leading parts that both paths share.
        EndCommonPath = Pos

        ' For each base path out of the common part,
        ' add a step to the parent path
        ParentPath = ""
        For Pos = EndCommonPath To UBound(BaseNames)
            ParentPath = ParentPath & "..\"
        Next Pos

        ' Add the target names that are out of the common part (they are subdirectories of the parent path)
        For Pos = EndCommonPath To UBound(TargetNames)
            ParentPath = ParentPath & TargetNames(Pos) & "\"
        Next Pos

        ' Remove the last backslash
        If Strings.Right(ParentPath, 1) = "\" Then ParentPath = Strings.Left(ParentPath, Strings.Len(ParentPath) - 1)

        Return ParentPath

    End Function

#End Region

#Region "Command Buttons"

    Sub UpdateLinkButtonClick()

        Dim Updated As Integer = 0

        ' Uses the links lying inside the selection, or the one at the cursor when none is wholly
        ' selected.
        Dim cc As List(Of Word.ContentControl) = Me.GetSelectedContentControls()
        If cc.Count = 0 Then
            MessageBox.Show("Put the cursor in a link, or select the links to update, then click Update Selected.", "Best Link Manager", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim frm As New UpdatingLinksForm()
        frm.Show()
        frm.ShowProgress("Updating links...")

        Dim WordContentControl As Word.ContentControl
        Dim failures As New List(Of String)

        For Each WordContentControl In cc

            Try
                If Me.UpdateContentControl(WordContentControl) Then Updated = Updated + 1
            Catch ex As Exception When IsExcelBusy(ex)
                ' The progress form is closed first so it does not linger behind the message.
                frm.Close()
                ShowExcelBusy()
                Exit Sub
            Catch ex As Exception
                failures.Add(WordContentControl.Title & ": " & ex.Message)
            End Try

        Next

        frm.Close()

        Me.ShowBatchDone("Update Selected", CountOf(Updated, "link") & " updated.", "updated", failures)

    End Sub

    Private Function CountOf(n As Integer, noun As String) As String
        ' Example: 1 gives "1 link"; 0 and 3 give "0 links" and "3 links".
        Return n & " " & noun & If(n = 1, "", "s")
    End Function

    Private Sub ShowBatchDone(command As String, summary As String, verb As String, failures As List(Of String))
        Dim msg As String = command & " is done. " & summary
        Dim icon As MessageBoxIcon = MessageBoxIcon.Information
        ' Failures turn the message into a warning and add one line per failed link.
        If failures.Count > 0 Then
            msg = msg & vbCrLf & vbCrLf & Me.CountOf(failures.Count, "link") & " could not be " & verb & ":" & vbCrLf & String.Join(vbCrLf, failures)
            icon = MessageBoxIcon.Warning
        End If
        MessageBox.Show(msg, "Best Link Manager", MessageBoxButtons.OK, icon)
    End Sub

    Sub UpdateAllButtonClick()

        Dim Updated As Integer = 0
        Dim cc As List(Of Word.ContentControl) = Me.GetAllContentControls()

        ' Show a form with a progress bar. Close the form normally or with an error. We don't want a dangling invisible form.
        Dim frm As New UpdatingLinksForm()
        frm.Show()
        frm.ShowProgress("Updating links...")

        Dim WordContentControl As Word.ContentControl
        Dim failures As New List(Of String)
        Dim processed As Integer = 0

        For Each WordContentControl In cc

            Try
                If Me.UpdateContentControl(WordContentControl) Then Updated = Updated + 1
            Catch ex As Exception When IsExcelBusy(ex)
                frm.Close()
                ShowExcelBusy()
                Exit Sub
            Catch ex As Exception
                failures.Add(WordContentControl.Title & ": " & ex.Message)
            End Try

            ' Show progress
            processed = processed + 1
            frm.ShowProgress("Updating links... " & processed & " of " & cc.Count)
            ' DoEvents lets the progress form repaint between links. It also lets Word handle user
            ' input while the loop runs.
            System.Windows.Forms.Application.DoEvents()
        Next

        frm.Close()

        Me.ShowBatchDone("Update All", CountOf(Updated, "link") & " updated.", "updated", failures)

    End Sub

    Public Sub ConvertOleLinksButtonClick()
        ' Convert legacy LINK Excel.Sheet fields to Content Controls.
        ' These are ordinary fields, not content controls.

        Dim OleFields As List(Of Word.Field) = GetAllExcelLinkFields()

        If OleFields.Count = 0 Then
            MessageBox.Show("No OLE Excel links were found in this document.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        ElseIf Not EnsureDocumentSaved() Then
            Exit Sub
        End If

        Dim frm As New UpdatingLinksForm()
        frm.Show()
        frm.ShowProgress("Converting links...")

        Dim ExcelApp As Object = Nothing
        Try
            ' GetObject throws when Excel is not running. The bare Catch leaves ExcelApp as
            ' Nothing, so a new instance is created.
            ExcelApp = Interaction.GetObject(, "Excel.Application")
        Catch
        End Try
        If ExcelApp Is Nothing Then
            ExcelApp = Interaction.CreateObject("Excel.Application")
        End If
        ExcelApp.Visible = True

        ' Shared across fields, so a workbook used by several LINK fields is looked up or opened
        ' only once.
        Dim WorkbookCache As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim Converted As Integer = 0
        Dim failures As New List(Of String)

        Dim OldDisplayAlerts As WdAlertLevel = app.DisplayAlerts
        ' Word alerts are silenced during conversion. The Finally restores the user's setting even
        ' if the loop throws.
        app.DisplayAlerts = WdAlertLevel.wdAlertsNone
        Try
            For Each OleField As Word.Field In OleFields
                Try
                    ConvertOleLinkField(OleField, ExcelApp, WorkbookCache)
                    Converted += 1
                Catch ex As Exception
                    failures.Add(ex.Message)
                End Try
                ' Failures are counted too, so progress advances whether or not a field converts.
                frm.ShowProgress("Converting links... " & (Converted + failures.Count) & " of " & OleFields.Count)
                System.Windows.Forms.Application.DoEvents()
            Next
        Finally
            app.DisplayAlerts = OldDisplayAlerts
        End Try
        frm.Close()

        Me.ShowBatchDone("Convert OLE Links", CountOf(Converted, "link") & " converted.", "converted", failures)

    End Sub

    Private Function GetAllExcelLinkFields() As List(Of Word.Field)
        Dim Result As New List(Of Word.Field)

        ' Main story
        Dim Fld As Word.Field
        ' A key is the story type plus the field-code start, which identifies one field position
        ' within a story. The main story and the other stories share this set.
        Dim SeenKeys As New HashSet(Of String)
        For Each Fld In app.ActiveDocument.Fields
            Me.AddExcelLinkFieldIfNew(Fld, Result, SeenKeys)
        Next

        ' Headers and footers live in the document's sections, not the main story.
        Dim WdHeaderFooters() As WdHeaderFooterIndex = {WdHeaderFooterIndex.wdHeaderFooterPrimary, WdHeaderFooterIndex.wdHeaderFooterFirstPage, WdHeaderFooterIndex.wdHeaderFooterEvenPages}
        Dim Sec As Word.Section
        For Each Sec In app.ActiveDocument.Sections
            For Each WdHeaderFooter As WdHeaderFooterIndex In WdHeaderFooters
                Dim Header As Word.HeaderFooter = Sec.Headers(WdHeaderFooter)
                ' A header linked to the previous section shows that section's content. It is
                ' skipped so its fields are not listed twice.
                If Header.Exists AndAlso Not Header.LinkToPrevious Then
                    For Each Fld In Header.Range.Fields
                        If Me.IsExcelLinkField(Fld) Then Result.Add(Fld)
                    Next
                End If
                Dim Footer As Word.HeaderFooter = Sec.Footers(WdHeaderFooter)
                If Footer.Exists AndAlso Not Footer.LinkToPrevious Then
                    For Each Fld In Footer.Range.Fields
                        If Me.IsExcelLinkField(Fld) Then Result.Add(Fld)
                    Next
                End If
            Next
        Next

        ' Floating text boxes, shadow stories, etc. each live in their own story range.
        Dim RngStory As Word.Range
        For Each RngStory In app.ActiveDocument.StoryRanges
            Select Case RngStory.StoryType
                ' This range covers the six header and footer story types, which are already
                ' gathered per section above.
                Case WdStoryType.wdMainTextStory, WdStoryType.wdEvenPagesHeaderStory To WdStoryType.wdFirstPageFooterStory
                    ' skip the main story and the header and footer stories (handled above)
                Case Else
                    Dim Rng As Word.Range = RngStory
                    ' Text boxes and similar stories of the same type are chained together.
                    ' NextStoryRange walks the chain until it returns Nothing.
                    Do While Not Rng Is Nothing
                        For Each Fld In Rng.Fields
                            Me.AddExcelLinkFieldIfNew(Fld, Result, SeenKeys)
                        Next
                        Rng = Rng.NextStoryRange
                    Loop
            End Select
        Next

        Return Result
    End Function

    Private Sub AddExcelLinkFieldIfNew(fld As Word.Field, result As List(Of Word.Field), seenKeys As HashSet(Of String))
        If Not Me.IsExcelLinkField(fld) Then Exit Sub
        ' Example key: "wdTextFrameStory|120".
        Dim Key As String = fld.Code.StoryType.ToString & "|" & fld.Code.Start
        If seenKeys.Contains(Key) Then Exit Sub
        seenKeys.Add(Key)
        result.Add(fld)
    End Sub

    Private Function IsExcelLinkField(fld As Word.Field) As Boolean
        ' The match can be anywhere in the code text and ignores case, so "Excel.Sheet.12" also
        ' counts.
        If fld.Type <> WdFieldType.wdFieldLink Then Return False
        Return fld.Code.Text.IndexOf("Excel.Sheet", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Example: LINK Excel.Sheet.12 "C:\\Data\\Book.xlsx" "Sheet1!R1C1" \a yields LINK,
    ''' Excel.Sheet.12, C:\Data\Book.xlsx, Sheet1!R1C1 and \a. Doubled backslashes are collapsed
    ''' only inside quotes. An unclosed quote takes the rest of the text, and "" gives an empty
    ''' token.
    ''' </summary>
    Private Function TokenizeFieldCode(code As String) As List(Of String)
        ' Split field-code argument text into whitespace-delimited tokens, keeping double-quoted arguments intact.
        Dim Tokens As New List(Of String)
        Dim Pos As Integer = 0
        Dim Len As Integer = code.Length
        Do While Pos < Len
            Do While Pos < Len AndAlso Char.IsWhiteSpace(code(Pos))
                Pos += 1
            Loop
            If Pos >= Len Then Exit Do
            If code(Pos) = """"c Then
                Pos += 1
                Dim Sb As New System.Text.StringBuilder
                Do While Pos < Len AndAlso code(Pos) <> """"c
                    Sb.Append(code(Pos))
                    Pos += 1
                Loop
                If Pos < Len Then Pos += 1
                Tokens.Add(Sb.ToString.Replace("\\", "\"))
            Else
                Dim Start As Integer = Pos
                Do While Pos < Len AndAlso Not Char.IsWhiteSpace(code(Pos))
                    Pos += 1
                Loop
                Tokens.Add(code.Substring(Start, Pos - Start))
            End If
        Loop
        Return Tokens
    End Function

    ''' <summary>
    ''' The cache key is the local path. A workbook found open or newly opened is stored and left
    ''' open, and opening one makes Excel visible.
    ''' </summary>
    Private Function GetOrOpenWorkbookByLocalPath(excelApp As Object, workbookCache As Dictionary(Of String, Object), localPath As String) As Object
        ' Return the cached workbook, or find it among the open workbooks, or open it.
        If workbookCache.ContainsKey(localPath) Then Return workbookCache(localPath)
        Dim Wb As Object = Nothing
        For Each Candidate In excelApp.Workbooks
            If String.Equals(ResolveCloudPathToLocal(Candidate.FullName), localPath, StringComparison.OrdinalIgnoreCase) Then
                Wb = Candidate
                Exit For
            End If
        Next
        If Wb Is Nothing Then
            Wb = excelApp.Workbooks.Open(localPath)
            excelApp.Visible = True
        End If
        workbookCache(localPath) = Wb
        Return Wb
    End Function

    ''' <summary>
    ''' Replaces a LINK field by a link content control in its place. An item that is no defined name,
    ''' such as a cell address, raises an error naming the item and the workbook.
    ''' </summary>
    Private Sub ConvertOleLinkField(OleField As Word.Field, ExcelApp As Object, WorkbookCache As Dictionary(Of String, Object))
        ' The tokens are LINK, the class, the workbook path, the item, then the switches.
        Dim Tokens As List(Of String) = Me.TokenizeFieldCode(OleField.Code.Text)
        Dim Workbook As Object = Me.GetOrOpenWorkbookByLocalPath(ExcelApp, WorkbookCache, Me.ResolveCloudPathToLocal(Tokens(2)))
        Dim Item As String = Tokens(3)
        Dim NameAndScope As String() = Me.ResolveNamedRangeScope(Workbook, Item.Substring(Item.LastIndexOf("!") + 1), Item)
        If NameAndScope Is Nothing Then
            Throw New ArgumentException(Item & " in " & Workbook.Name & " is not a named range, so its link was not converted.")
        End If

        ' Deleting the field leaves its result range empty, where the field stood.
        Dim Target As Word.Range = OleField.Result
        OleField.Delete()
        Me.AddLinkControl(Target, Workbook, NameAndScope(0), NameAndScope(1))
    End Sub

    Private Function ResolveNamedRangeScope(excelWorkbook As Object, bareCandidate As String, prefixedCandidate As String) As String()
        ' Resolve whether candidate name is defined at workbook scope or on a worksheet.
        ' Return {bareName, scopeTag} where scopeTag is "Workbook" or the worksheet name; Nothing if the name is not found.
        For Each Candidate In excelWorkbook.Names
            ' Excel may report a sheet-scoped name as "Sheet1!Total", so both spellings are
            ' accepted. The bare name is always returned, and the first matching name wins.
            If Candidate.Name = bareCandidate OrElse Candidate.Name = prefixedCandidate Then
                If TypeOf Candidate.Parent Is Microsoft.Office.Interop.Excel.Workbook Then
                    Return {bareCandidate, "Workbook"}
                ElseIf TypeOf Candidate.Parent Is Microsoft.Office.Interop.Excel.Worksheet Then
                    Return {bareCandidate, Candidate.Parent.Name}
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Function GetSourceExcelRange(cc As Word.ContentControl) As Object

        ' Use the running Excel if there is one.
        On Error Resume Next
        Dim ExcelApp As Object = Interaction.GetObject(, "Excel.Application")
        On Error GoTo 0
        If ExcelApp Is Nothing Then
            ExcelApp = Interaction.CreateObject("Excel.Application")
        End If

        ' An open workbook is matched only when its relative path, computed as in the loop below,
        ' equals this stored text exactly. Otherwise the file is opened from disk.
        Dim LocalLinkStoredPath As String = Me.ExtractWorkbookRelativePath(cc.Title)

        If String.IsNullOrWhiteSpace(LocalLinkStoredPath) Then Return Nothing

        Dim ExcelWorkbook As Object
        Dim ExcelTargetWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ThisRelativePath As String
        For Each ExcelWorkbook In ExcelApp.Workbooks
            ThisRelativePath = GetRelativePath(Me.GetActiveDocumentLocalPath(), Me.ResolveCloudPathToLocal(ExcelWorkbook.FullName))
            If ThisRelativePath = LocalLinkStoredPath Then
                ExcelTargetWorkbook = ExcelWorkbook
                Exit For
            End If
        Next

        ' The stored path is resolved against the document folder. If the file is missing, the
        ' error goes to the caller.
        If ExcelTargetWorkbook Is Nothing Then
            ' Workbook not open, so open it
            ExcelTargetWorkbook = ExcelApp.Workbooks.Open(Me.GetAbsolutePath(LocalLinkStoredPath))
            ExcelApp.Visible = True
        End If

        ' find the relevant cell
        Dim RangeName As String = Me.ExtractRangeName(cc.Title)
        Dim Scope As String = Me.ExtractScope(cc.Title)
        Return Me.GetNamedRange(ExcelTargetWorkbook, RangeName, Scope)

    End Function

    Private Function GetNamedRange(ExcelTargetWorkbook As Object, RangeName As String, Scope As String) As Object
        Dim RangeObject As Object

        ' Workbook-scoped names are read from the workbook's Names, and any other scope is treated
        ' as a worksheet name. A missing name raises an error rather than returning Nothing.
        If Scope = "Workbook" Then
            RangeObject = ExcelTargetWorkbook.Names.Item(RangeName).RefersToRange
        Else
            RangeObject = ExcelTargetWorkbook.Worksheets(Scope).Names.Item(RangeName).RefersToRange
        End If

        Return RangeObject
    End Function

    ''' <summary>
    ''' A missing workbook or name raises, and the callers list it as a failure or show the busy
    ''' message. A link keeps its case, date or colour effect.
    ''' </summary>
    Public Function UpdateContentControl(cc As Word.ContentControl) As Boolean
        Dim SourceRange As Object = Me.GetSourceExcelRange(cc)
        If SourceRange Is Nothing Then Return False
        Me.FillContentControl(cc, SourceRange)
        Return True
    End Function

    Private Sub FillContentControl(cc As Word.ContentControl, SourceRange As Object)
        If cc.Type = WdContentControlType.wdContentControlPicture Then
            ' Excel hands the picture over the clipboard.
            SourceRange.CopyPicture(XlPictureAppearance.xlScreen, XlCopyPictureFormat.xlPicture)
            cc.Range.Paste()
            Me.Recolor(cc)
        Else
            cc.Range.Text = Me.GetExcelCellValue(SourceRange)
            Me.Reformat(cc, SourceRange)
        End If
    End Sub

    ''' <summary>
    ''' Example: document folder "C:\Docs\Reports" with "..\Data\Book.xlsx" gives
    ''' "C:\Docs\Data\Book.xlsx". GetAbsolutePathName collapses the ".." steps.
    ''' </summary>
    Public Function GetAbsolutePath(relativePath As String) As String
        ' Returns the absolute path of a path relative to the active document.
        ' Files must be in same drive for this to work

        Dim ParentPath As String = Me.GetActiveDocumentLocalPath()

        ' If the path is empty, then assume it's relative to the default Word folder
        If ParentPath = "" Then
            ParentPath = app.Options.DefaultFilePath(Word.WdDefaultFilePath.wdDocumentsPath)
        End If

        Dim ScriptObj As Object
        ScriptObj = CreateObject("Scripting.FileSystemObject")
        GetAbsolutePath = ScriptObj.GetAbsolutePathName(ScriptObj.BuildPath(ParentPath, relativePath))

    End Function

    Sub ClearLinkButtonClick()
        Dim cc As Word.ContentControl
        For Each cc In GetSelectedContentControls()
            Me.ClearContentControl(cc)
        Next
    End Sub

    Sub ClearAllButtonClick()
        Dim cc As Word.ContentControl
        For Each cc In GetAllContentControls()
            Me.ClearContentControl(cc)
        Next
    End Sub

    Public Sub ClearContentControl(cc As Word.ContentControl)
        ' The title and tag stay, so Update fills the link again.
        cc.Range.Text = ""
    End Sub

    Sub ChangeWorkbookButtonClick()
        If Not EnsureDocumentSaved() Then Exit Sub

        ' Get list of workbooks
        Dim LinkedWorkbooks = CreateObject("Scripting.Dictionary")
        Dim LinkCc As Word.ContentControl
        Dim LinkedWorkbookPath As String
        For Each LinkCc In GetAllContentControls()
            If InStr(LinkCc.Title, ":") > 0 Then
                LinkedWorkbookPath = Me.ExtractWorkbookRelativePath(LinkCc.Title)
                If Not LinkedWorkbooks.Exists(LinkedWorkbookPath) Then
                    LinkedWorkbooks.Add(LinkedWorkbookPath, Nothing)
                End If
            End If
        Next

        If LinkedWorkbooks.Count = 0 Then
            MessageBox.Show("This document doesn't have any links to change yet.", "Best Link Manager", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Load the linked workbooks into a form to prompt the user
        Dim SelectForm As New ChangeWorkbookForm
        For Each WorkbookKey In LinkedWorkbooks.Keys
            SelectForm.WorkbooksListBox.Items.Add(WorkbookKey)
        Next

        SelectForm.ShowDialog()

        ' Return if nothing is selected
        If SelectForm.SelectedWorkbook = "" Then
            MessageBox.Show("No workbook selected. Operation canceled.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Prompt the user to select a new workbook
        Dim OldWorkbookPath As String
        Dim NewTarget As String
        Dim NewRelativeTarget As String
        Dim ActiveDocumentPath As String

        OldWorkbookPath = SelectForm.SelectedWorkbook
        ActiveDocumentPath = GetActiveDocumentLocalPath()
        If Strings.Right(ActiveDocumentPath, 1) <> "\" Then
            ActiveDocumentPath = ActiveDocumentPath & "\"
        End If

        With app.FileDialog(MsoFileDialogType.msoFileDialogFilePicker)
            .InitialFileName = ActiveDocumentPath ' Set the initial directory
            .AllowMultiSelect = False
            .Title = "Select the new workbook"
            .Filters.Clear() ' Clear default filters
            .Filters.Add("Excel Files", "*.xlsx; *.xlsm; *.xlsb; *.xls", 1) ' Add support for multiple extensions

            If .Show = -1 Then ' -1 indicates the user clicked OK
                NewTarget = .SelectedItems(1)
                NewTarget = ResolveCloudPathToLocal(NewTarget)
                NewRelativeTarget = GetRelativePath(GetActiveDocumentLocalPath(), NewTarget)
            Else
                Exit Sub ' User canceled the dialog
            End If
        End With

        ' relink the controls that point to the selected workbook
        Dim RelinkCc As Word.ContentControl
        For Each RelinkCc In GetAllContentControls()
            ' The whole stored path must equal the old one, so a link to another workbook whose path
            ' starts with it is left alone. For example, "Total:Workbook:Old.xlsx" becomes
            ' "Total:Workbook:..\Data\New.xlsx".
            If ExtractWorkbookRelativePath(RelinkCc.Title) = OldWorkbookPath Then
                RelinkCc.Title = ExtractRangeName(RelinkCc.Title) & ":" & ExtractScope(RelinkCc.Title) & ":" & NewRelativeTarget
            End If
        Next

        ' Verify that each relinked control's named range exists in the new workbook.
        Dim Missing As New List(Of String)
        Dim CheckCc As Word.ContentControl
        For Each CheckCc In GetAllContentControls()
            ' Checks every link that now points at the new path, including links that already
            ' pointed there before. GetSourceExcelRange opens the new workbook if needed. A
            ' missing name raises an error, which is caught and recorded.
            If ExtractWorkbookRelativePath(CheckCc.Title) = NewRelativeTarget Then
                Try
                    If GetSourceExcelRange(CheckCc) Is Nothing Then
                        Missing.Add(ExtractRangeName(CheckCc.Title))
                    End If
                Catch ex As Exception
                    Missing.Add(ExtractRangeName(CheckCc.Title))
                End Try
                System.Windows.Forms.Application.DoEvents()
            End If
        Next

        Dim ChangeWorkbookMessage As String = "Links to old workbook have been relinked to the new workbook. Use Update Link or Update All to update."
        If Missing.Count > 0 Then
            ' Keeps one entry per distinct range name, in first-seen order.
            Dim Unique As New List(Of String)
            For Each MissingName As String In Missing
                If Not Unique.Contains(MissingName) Then Unique.Add(MissingName)
            Next
            ChangeWorkbookMessage = ChangeWorkbookMessage & vbCrLf & vbCrLf & Unique.Count & " named range(s) were not found in the new workbook and will need attention before they can be updated:" & vbCrLf & String.Join(vbCrLf, Unique)
        End If
        MessageBox.Show(ChangeWorkbookMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    Public Sub HighlightAllButtonClick()
        Dim cc As Word.ContentControl
        For Each cc In GetAllContentControls()
            Me.Highlight(cc)
        Next
    End Sub

    Public Sub UnhighlightAllButtonClick()
        Dim cc As Word.ContentControl
        For Each cc In GetAllContentControls()
            Me.Unhighlight(cc)
        Next
    End Sub

    Private Sub Highlight(cc As Word.ContentControl)
        ' Only titles with exactly two colons are marked, which is the three-part form the Extract
        ' functions read.
        If InStr(cc.Title, ":") > 0 AndAlso UBound(Strings.Split(cc.Title, ":")) = 2 Then
            Select Case cc.Type
                ' Pictures get a 2.25 pt turquoise border on all four sides; text gets a turquoise
                ' highlight.
                Case WdContentControlType.wdContentControlPicture
                    With cc.Range.InlineShapes(1).Borders(WdBorderType.wdBorderBottom)
                        .LineStyle = WdLineStyle.wdLineStyleSingle
                        .LineWidth = WdLineWidth.wdLineWidth225pt
                        .Color = WdColor.wdColorTurquoise
                    End With
                    With cc.Range.InlineShapes(1).Borders(WdBorderType.wdBorderTop)
                        .LineStyle = WdLineStyle.wdLineStyleSingle
                        .LineWidth = WdLineWidth.wdLineWidth225pt
                        .Color = WdColor.wdColorTurquoise
                    End With
                    With cc.Range.InlineShapes(1).Borders(WdBorderType.wdBorderLeft)
                        .LineStyle = WdLineStyle.wdLineStyleSingle
                        .LineWidth = WdLineWidth.wdLineWidth225pt
                        .Color = WdColor.wdColorTurquoise
                    End With
                    With cc.Range.InlineShapes(1).Borders(WdBorderType.wdBorderRight)
                        .LineStyle = WdLineStyle.wdLineStyleSingle
                        .LineWidth = WdLineWidth.wdLineWidth225pt
                        .Color = WdColor.wdColorTurquoise
                    End With
                Case Else
                    cc.Range.HighlightColorIndex = WdColorIndex.wdTurquoise
            End Select
        End If
    End Sub

    Private Sub Unhighlight(cc As Word.ContentControl)

        If InStr(cc.Title, ":") > 0 AndAlso UBound(Strings.Split(cc.Title, ":")) = 2 Then
            Select Case cc.Type
                Case WdContentControlType.wdContentControlPicture
                    ' Enable = 0 clears all four borders at once, including any the picture had
                    ' before it was highlighted.
                    cc.Range.InlineShapes(1).Borders.Enable = 0
                Case Else
                    ' wdAuto removes the highlight.
                    cc.Range.HighlightColorIndex = WdColorIndex.wdAuto
            End Select
        End If

    End Sub

    Sub BreakButtonClick()
        Dim cc As Word.ContentControl
        For Each cc In GetSelectedContentControls()
            ' A locked control cannot be deleted, so the lock is cleared first. Delete(False)
            ' leaves the content in place as plain text.
            If cc.LockContentControl Then
                cc.LockContentControl = False
            End If
            cc.Delete(False)
        Next
    End Sub

#End Region


#Region "Link Title and Scope"

    Function IsRangeMultiCell(Range As Object) As Boolean
        IsRangeMultiCell = (Range.Cells.Count > 1)
    End Function

    Public Function GetExcelCellValue(Range As Object) As String

        ' Converts an Excel cell to a Word paragraph
        Dim CellText As String

        ' Get whole cell text
        CellText = Range.Text

        ' Replace the cell line breaks with Word line breaks
        CellText = CellText.Replace(vbCrLf, vbVerticalTab) 'convert "\r\n" to "\v"
        ' The CRLF pair was replaced first, so it becomes one line break instead of two. A
        ' vertical tab is Word's manual line break, which keeps the cell's text in one paragraph.
        CellText = CellText.Replace(vbCr, vbVerticalTab) 'convert "\r" to "\v"
        CellText = CellText.Replace(vbLf, vbVerticalTab) 'convert "\n" to "\v"

        ' An empty cell becomes a single space so the control is never left empty.
        If CellText = "" Then
            CellText = " "
        End If

        GetExcelCellValue = CellText

    End Function

    ''' <summary>
    ''' Link titles have the form name:scope:relative path, for example
    ''' "Total:Workbook:..\Data\Book.xlsx" or "Total:Sheet1:Book.xlsx". This returns the first part,
    ''' or the whole string when there is no colon.
    ''' </summary>
    Public Function ExtractRangeName(InputString As String) As String
        ' Take the first part -- no scope
        Dim Parts As String() = Strings.Split(InputString, ":")
        ExtractRangeName = Parts(0)

    End Function

    ''' <summary>
    ''' "Total:Workbook" has only two parts and yields "". A scope counts only when a path follows
    ''' it.
    ''' </summary>
    Public Function ExtractScope(InputString As String) As String

        ' This function returns the scope -- the second part of the title.
        ' It's either a worksheet or the workbook

        Dim strParts() As String

        If UBound(Split(InputString, ":")) < 2 Then
            ExtractScope = ""
            Exit Function
        End If

        ' Split the input string by colons
        strParts = Split(InputString, ":")

        ' Get the scope (the second element, index 1)
        ExtractScope = strParts(1)

    End Function

    ''' <summary>
    ''' The title is split on every colon and only the third part is returned. The stored path must
    ''' therefore contain no colon to come back whole. A title with fewer than three parts gives "",
    ''' and IsLinkControl then treats the control as not a link.
    ''' </summary>
    Public Function ExtractWorkbookRelativePath(InputString As String) As String

        ' This function returns the workbook relative path
        Dim strParts() As String

        ' If only two parts, then return ""
        If UBound(Split(InputString, ":")) < 2 Then
            ExtractWorkbookRelativePath = ""
            Exit Function
        End If

        ' Split the input string by colons
        strParts = Split(InputString, ":")

        ' Get the workbook path (it will be the third element, index 2)
        ExtractWorkbookRelativePath = strParts(2)

    End Function

#End Region

#Region "Image Color"

    Public Sub AutomaticColorButtonClick()
        ChangeColor(MsoPictureColorType.msoPictureAutomatic, "Original")
    End Sub

    Public Sub GrayscaleButtonClick()
        ChangeColor(MsoPictureColorType.msoPictureGrayscale, "Grayscale")
    End Sub

    Public Sub BlackAndWhiteButtonClick()
        ChangeColor(MsoPictureColorType.msoPictureBlackAndWhite, "Black and White")
    End Sub

    Public Sub WatermarkButtonClick()
        ChangeColor(MsoPictureColorType.msoPictureWatermark, "Watermark")
    End Sub

    ''' <summary>
    ''' The label is stored in Tag so Recolor can apply it again, and it replaces any case or date
    ''' tag. Only the first inline shape changes. Each control without a picture shows its own
    ''' message.
    ''' </summary>
    Private Sub ChangeColor(ColorType As MsoPictureColorType, Label As String)
        Dim CC As Word.ContentControl
        For Each CC In GetSelectedContentControls()
            With CC.Range
                ' Image?
                If .InlineShapes.Count > 0 Then
                    Dim sh As Word.InlineShape = .InlineShapes(1)  ' single inline shape in control

                    ' Best Link Math was formerly able to modify figures. Now it only modifies inline images or pictures, not vector objects.
                    If sh.Type = WdInlineShapeType.wdInlineShapePicture Then
                        sh.PictureFormat.ColorType = ColorType
                        CC.Tag = Label
                    Else
                        MessageBox.Show("The selected item is not an image.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                Else
                    MessageBox.Show("No image found in the selection.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Called to apply the stored picture colour again. A control without a picture shows a message
    ''' and stops.
    ''' </summary>
    Private Sub Recolor(cc As Word.ContentControl)

        ' This reads the colour to use from the ContentControl Tag and applies it again.

        Dim SelectedImageColor As MsoPictureColorType
        Dim Tag As Object = cc.Tag
        ' Tags are matched by substring in this order. An empty or unknown tag falls back to the
        ' original colours.
        If InStr(1, Tag, "Original") > 0 Then
            SelectedImageColor = MsoPictureColorType.msoPictureAutomatic
        ElseIf InStr(1, Tag, "Grayscale") > 0 Then
            SelectedImageColor = MsoPictureColorType.msoPictureGrayscale
        ElseIf InStr(1, Tag, "Black and White") > 0 Then
            SelectedImageColor = MsoPictureColorType.msoPictureBlackAndWhite
        ElseIf InStr(1, Tag, "Watermark") > 0 Then
            SelectedImageColor = MsoPictureColorType.msoPictureWatermark
        Else
            SelectedImageColor = MsoPictureColorType.msoPictureAutomatic
        End If

        With cc.Range
            ' Image?

            If .InlineShapes.Count > 0 Then
                Dim sh As Word.InlineShape = .InlineShapes(1)  ' single inline shape in control

                ' Best Link Math was formerly able to modify figures. Now it only modifies inline images or pictures, not vector objects.
                If sh.Type = WdInlineShapeType.wdInlineShapePicture Then
                    sh.PictureFormat.ColorType = SelectedImageColor
                Else
                    MessageBox.Show("The selected item is not an image.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub

                End If
            Else
                MessageBox.Show("No image found in the selection.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub

            End If
        End With
    End Sub

    ''' <summary>
    ''' The tests run in order and the first substring found wins.
    ''' </summary>
    Private Sub Reformat(cc As Word.ContentControl, Optional SourceRange As Object = Nothing)

        ' This reads the text format from the ContentControl Tag and applies it again.

        Dim Tag As Object = cc.Tag
        If InStr(1, Tag, "Lower") > 0 Then
            cc.Range.Text = ToLowercase(cc.Range.Text)
        ElseIf InStr(1, Tag, "Upper") > 0 Then
            cc.Range.Text = ToUppercase(cc.Range.Text)
        ElseIf InStr(1, Tag, "Title") > 0 Then
            cc.Range.Text = ToTitleCase(cc.Range.Text)
        ElseIf InStr(1, Tag, "Sentence") > 0 Then
            cc.Range.Text = ToSentenceCase(cc.Range.Text)
        ElseIf InStr(1, Tag, "LongDate") > 0 Then
            Me.ApplyDateFormat(cc, SourceRange, True)
        ElseIf InStr(1, Tag, "ShortDate") > 0 Then
            Me.ApplyDateFormat(cc, SourceRange, False)
        End If
    End Sub

    Private Sub ApplyDateFormat(cc As Word.ContentControl, SourceRange As Object, UseLongForm As Boolean)
        ' When there is no source range or its value is not a date, nothing changes and the text
        ' from the last update stays.
        If SourceRange IsNot Nothing AndAlso IsDate(SourceRange.Value) Then
            Dim CellDate As Date = CDate(SourceRange.Value)
            If UseLongForm Then
                ' The long form is month name, day and four-digit year, with month names from the
                ' current culture. In "M/d/yyyy" the "/" is the culture's date separator.
                cc.Range.Text = CellDate.ToString("MMMM d, yyyy")
            Else
                cc.Range.Text = CellDate.ToString("M/d/yyyy")
            End If
        End If
    End Sub

    Private Function FindContentControlAtSelection(Optional TargetRange As Word.Range = Nothing) As Word.ContentControl
        If TargetRange Is Nothing Then
            TargetRange = app.Selection.Range
        End If

        Dim Position As Integer = TargetRange.Start
        For Each cc As Word.ContentControl In GetAllContentControls()
            ' Both ends are inclusive, so a cursor just after the last character still counts.
            ' Positions restart in every story, so InStory stops a header position from matching a
            ' body control. The first control in GetAllContentControls order wins.
            If Position >= cc.Range.Start AndAlso Position <= cc.Range.End AndAlso TargetRange.InStory(cc.Range) Then
                Return cc
            End If
        Next

        Return Nothing
    End Function

    Private Function GetSelectedContentControls() As List(Of Word.ContentControl)
        Dim SelRange As Word.Range = app.Selection.Range
        Dim Result As New List(Of Word.ContentControl)
        Dim cc As Word.ContentControl

        For Each cc In GetAllContentControls()
            ' Only controls lying wholly inside the selection are taken. A selection inside one
            ' control falls back to the cursor lookup below.
            If cc.Range.InRange(SelRange) Then
                Result.Add(cc)
            End If
        Next

        ' Nothing selected, so use the link at the cursor
        If Result.Count = 0 Then
            cc = FindContentControlAtSelection(SelRange)
            If cc IsNot Nothing Then
                Result.Add(cc)
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Collects controls from the body, each section's own headers and footers, and the other
    ''' stories, then keeps only those with link titles.
    ''' </summary>
    Private Function GetAllContentControls() As List(Of Word.ContentControl)
        Dim Result As New List(Of Word.ContentControl)

        ' Main story
        Dim cc As Word.ContentControl
        For Each cc In app.ActiveDocument.ContentControls
            Result.Add(cc)
        Next

        ' Headers and footers live in the document's sections, not the main story.
        Dim WdHeaderFooters() As WdHeaderFooterIndex = {WdHeaderFooterIndex.wdHeaderFooterPrimary, WdHeaderFooterIndex.wdHeaderFooterFirstPage, WdHeaderFooterIndex.wdHeaderFooterEvenPages}
        Dim Sec As Word.Section
        For Each Sec In app.ActiveDocument.Sections
            For Each WdHeaderFooter As WdHeaderFooterIndex In WdHeaderFooters
                Dim Header As Word.HeaderFooter = Sec.Headers(WdHeaderFooter)
                If Header.Exists AndAlso Not Header.LinkToPrevious Then
                    For Each cc In Header.Range.ContentControls
                        Result.Add(cc)
                    Next
                End If
                Dim Footer As Word.HeaderFooter = Sec.Footers(WdHeaderFooter)
                If Footer.Exists AndAlso Not Footer.LinkToPrevious Then
                    For Each cc In Footer.Range.ContentControls
                        Result.Add(cc)
                    Next
                End If
            Next
        Next

        ' Floating text boxes, shadow stories, etc. each live in their own story range.
        Dim RngStory As Word.Range
        For Each RngStory In app.ActiveDocument.StoryRanges
            Select Case RngStory.StoryType
                Case WdStoryType.wdMainTextStory, WdStoryType.wdEvenPagesHeaderStory To WdStoryType.wdFirstPageFooterStory
                    ' skip the main story and the header and footer stories (handled above)
                Case Else
                    Dim Rng As Word.Range = RngStory
                    Do While Not Rng Is Nothing
                        For Each cc In Rng.ContentControls
                            Result.Add(cc)
                        Next
                        Rng = Rng.NextStoryRange
                    Loop
            End Select
        Next

        ' Keep only the controls that are links
        Return Result.Where(AddressOf IsLinkControl).ToList()
    End Function

    Private Function IsLinkControl(cc As Word.ContentControl) As Boolean
        ' A Nothing title is treated as "". A link needs both a name and a path, so two-part
        ' titles are excluded.
        Dim Title As String = If(cc.Title, "")
        Return ExtractRangeName(Title) <> "" AndAlso ExtractWorkbookRelativePath(Title) <> ""
    End Function

#End Region

#Region "Paste Format For Range"

    Sub LowercaseButtonClick()
        Dim cc As Word.ContentControl = Me.FindContentControlAtSelection()
        ' Case formats apply only to plain-text controls. The tag is kept so that Reformat can
        ' apply the format again.
        If Not cc Is Nothing AndAlso cc.Type = WdContentControlType.wdContentControlText Then
            cc.Range.Text = ToLowercase(cc.Range.Text)
            cc.Tag = "Lower"
        End If
    End Sub

    Sub UppercaseButtonClick()
        Dim cc As Word.ContentControl = Me.FindContentControlAtSelection()
        If Not cc Is Nothing AndAlso cc.Type = WdContentControlType.wdContentControlText Then
            cc.Range.Text = ToUppercase(cc.Range.Text)
            cc.Tag = "Upper"
        End If
    End Sub

    Sub TitleCaseButtonClick()
        Dim cc As Word.ContentControl = Me.FindContentControlAtSelection()
        If Not cc Is Nothing AndAlso cc.Type = WdContentControlType.wdContentControlText Then
            cc.Range.Text = ToTitleCase(cc.Range.Text)
            cc.Tag = "Title"
        End If
    End Sub

    Sub SentenceCaseButtonClick()
        Dim cc As Word.ContentControl = Me.FindContentControlAtSelection()
        If Not cc Is Nothing AndAlso cc.Type = WdContentControlType.wdContentControlText Then
            cc.Range.Text = ToSentenceCase(cc.Range.Text)
            cc.Tag = "Sentence"
        End If
    End Sub

    Public Sub OriginalCaseButtonClick()
        Dim cc As Word.ContentControl = Me.FindContentControlAtSelection()
        If Not cc Is Nothing Then
            ' Unlike the case buttons, this is not limited to text controls.
            cc.Tag = "" ' Set tag to empty so the update applies no format
            Me.UpdateContentControl(cc)
        End If
    End Sub

    Private Sub DateButtonClick(UseLongForm As Boolean, TagValue As String)
        Dim cc As Word.ContentControl = Me.FindContentControlAtSelection()
        If Not cc Is Nothing AndAlso cc.Type = WdContentControlType.wdContentControlText Then
            ' Only apply a date format if the source is a single cell containing a date; otherwise warn the user.
            Dim SourceRange As Object = Me.GetSourceExcelRange(cc)
            If SourceRange Is Nothing OrElse Me.IsRangeMultiCell(SourceRange) OrElse Not IsDate(SourceRange.Value) Then
                MessageBox.Show("The selected link isn't a single date cell.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' The tag is set only after the checks above, so a rejected link keeps its previous
            ' format.
            cc.Tag = TagValue
            Me.ApplyDateFormat(cc, SourceRange, UseLongForm)
        End If
    End Sub

    Public Sub LongDateButtonClick()
        DateButtonClick(UseLongForm:=True, TagValue:="LongDate")
    End Sub

    Public Sub ShortDateButtonClick()
        DateButtonClick(UseLongForm:=False, TagValue:="ShortDate")
    End Sub

    Public Function ToLowercase(str As String) As String
        ' For example: ToLowerCase("Hello World") Returns "hello world"
        ToLowercase = LCase(str)
    End Function

    Public Function ToUppercase(str As String) As String
        ' For example: ToUppercase("Hello World") returns "HELLO WORLD"
        ToUppercase = UCase(str)
    End Function

    Public Function ToTitleCase(str As String) As String
        ' For example: ToTitleCase("hello world") returns "Hello World"
        Dim i As Integer
        Dim strSplit() As String
        ' Only spaces separate words, and the rest of each word is lowercased. For example, "HELLO
        ' wORLD" gives "Hello World" and "well-known" gives "Well-known".
        strSplit = Split(LCase(str), " ")
        For i = LBound(strSplit) To UBound(strSplit)
            If Len(strSplit(i)) > 0 Then
                strSplit(i) = UCase(Left(strSplit(i), 1)) & Mid(strSplit(i), 2)
            End If
        Next i
        ToTitleCase = Join(strSplit, " ")
    End Function


    Public Function ToSentenceCase(input As String) As String
        ' For example: ToSentenceCase("hello world. this is a test.") returns "Hello world. This is a test."
        If String.IsNullOrEmpty(input) Then Return input

        ' Everything is lowercased first, so capitals inside a sentence, such as names, are lost.
        Dim lowerCasedText As String = input.ToLower()

        ' Use StringBuilder for efficient string concatenation
        Dim result As New Text.StringBuilder()
        Dim capitalizeNext As Boolean = True ' True at the start of the text or after a sentence delimiter

        For Each currentChar As Char In lowerCasedText
            ' If the current character should be capitalized, and it's a letter
            If capitalizeNext AndAlso Char.IsLetter(currentChar) Then
                result.Append(Char.ToUpper(currentChar))
                capitalizeNext = False ' Reset the flag after capitalizing the first letter
            Else
                result.Append(currentChar)
            End If

            ' Check if the current character is a sentence delimiter
            If currentChar = "."c OrElse currentChar = "!"c OrElse currentChar = "?"c Then
                capitalizeNext = True ' Set flag to capitalize the next letter
            End If
        Next

        ' Return the sentence-cased string
        Return result.ToString()
    End Function

#End Region

End Class

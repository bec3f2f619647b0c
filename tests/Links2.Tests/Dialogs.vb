Imports System.Reflection

''' <summary>Answers the dialogs that a command opens, as a user would.</summary>
Friend Module Dialogs
    Friend ReadOnly Dismiss As Action(Of Form) = Sub(f) f.Close()

    ''' <summary>
    ''' Runs the command and answers each dialog it opens with the next answer (one beyond them is
    ''' closed). Returns each dialog's message, or its title when it is no message box.
    ''' </summary>
    Friend Function Answer(command As Action, ParamArray answers As Action(Of Form)()) As List(Of String)
        Dim pending As New Queue(Of Action(Of Form))(answers)
        Dim seen As New List(Of String)()
        Dim answered As New HashSet(Of Form)()
        Using timer As New Timer() With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    Dim dialog As Form = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not TypeOf f Is UpdatingLinksForm AndAlso Not answered.Contains(f))
                    If dialog Is Nothing Then Return
                    answered.Add(dialog)
                    Dim text = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    seen.Add(If(text Is Nothing, dialog.Text, CStr(text.GetValue(dialog))))
                    If pending.Count > 0 Then pending.Dequeue()(dialog) Else dialog.Close()
                End Sub
            timer.Start()
            command()
        End Using
        Assert.Empty(pending)
        Return seen
    End Function

    ''' <summary>Types the file's path into the file picker and clicks Open.</summary>
    Friend Function PickFile(file As String) As Action(Of Form)
        Return Sub(f)
                   AllControls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                   AllControls(Of Button)(f).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
               End Sub
    End Function

    ''' <summary>Picks the item in the dialog's list and clicks OK.</summary>
    Friend Function Choose(item As String) As Action(Of Form)
        Return Sub(f)
                   AllControls(Of ListBox)(f).Single().SelectedItem = item
                   AllControls(Of Button)(f).Single(Function(b) b.Text = "OK").PerformClick()
               End Sub
    End Function

    Friend Function AllControls(Of T As Control)(parent As Control) As IEnumerable(Of T)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) AllControls(Of Control)(c).Prepend(c)).OfType(Of T)()
    End Function

    ''' <summary>Lets work go on (such as a dialog's awaited request) until the condition holds, 15 s at most.</summary>
    Friend Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline As Date = Date.Now.AddSeconds(15)
        Do Until condition() OrElse Date.Now > deadline
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub
End Module

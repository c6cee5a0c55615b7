' Drives the program's windows as a user does. The tests that use it need a display: run them
' under Xvfb (xvfb-run -a dotnet test ...).
Friend Module Ui

    ' Runs action while a timer answers every modal window the program opens, newest first, with
    ' the next answer: a String clicks the button of that text, an Action(Of Form) does its work
    ' on the window. A window left without an answer, or without that button, is closed. Gives
    ' back each window seen, as "caption: message". Mono only: its message boxes are forms.
    Friend Function Answering(action As Action, ParamArray answers() As Object) As List(Of String)
        Dim pending As New Queue(Of Object)(answers)
        Dim seen As New List(Of String)()
        Dim counted As New HashSet(Of Form)()
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    Dim dialog = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                    If dialog Is Nothing Then Return
                    If counted.Add(dialog) Then seen.Add($"{dialog.Text}: {MessageOf(dialog)}")
                    If pending.Count = 0 Then
                        dialog.Close()
                        Return
                    End If
                    Dim answer = pending.Peek()
                    Dim work = TryCast(answer, Action(Of Form))
                    If work Is Nothing Then
                        Dim button = Find(Of Button)(dialog, Function(b) b.Text.Replace("&", "") = CStr(answer))
                        If button Is Nothing Then
                            dialog.Close()
                            Return
                        End If
                        work = Sub(f) button.PerformClick()
                    End If
                    pending.Dequeue()
                    ' Run after this tick: the timer does not tick again inside its own handler,
                    ' and the answer may open the next window.
                    dialog.BeginInvoke(work, dialog)
                End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function

    ' Mono's message box paints its text; it keeps it in a field.
    Private Function MessageOf(dialog As Form) As String
        Dim field = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Return If(field Is Nothing, "", CStr(field.GetValue(dialog)))
    End Function

    ' The main window over repo, shown, as Sub Main opens it after login.
    Friend Function ShowMainForm(repo As RomaneioRepository) As MainForm
        Dim form As New MainForm(repo, "Master", "Master")
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Friend Function Find(Of T As Control)(root As Control, match As Func(Of T, Boolean)) As T
        For Each child As Control In root.Controls
            Dim typed = TryCast(child, T)
            If typed IsNot Nothing AndAlso match(typed) Then Return typed
            Dim found = Find(child, match)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ' Selects the tab pages of the path in turn, e.g. OpenTab(form, "Cadastros", "Clientes").
    Friend Function OpenTab(root As Control, ParamArray path() As String) As TabPage
        Dim page As TabPage = Nothing
        For Each name In path
            page = Find(Of TabPage)(If(page, root), Function(p) p.Text = name)
            DirectCast(page.Parent, TabControl).SelectedTab = page
        Next
        Application.DoEvents()
        Return page
    End Function

    ' The input beside the caption label.
    Friend Function Field(root As Control, label As String) As Control
        Dim caption = Find(Of Label)(root, Function(l) l.Text = label)
        Return caption.Parent.Controls.Cast(Of Control)().First(Function(c) Not TypeOf c Is Label AndAlso Not TypeOf c Is Button)
    End Function

    Friend Sub Click(root As Control, buttonText As String)
        Find(Of Button)(root, Function(b) b.Text = buttonText).PerformClick()
        Application.DoEvents()
    End Sub

    ' Selects the grid row whose column holds value; gives back that row's data.
    Friend Function SelectRow(grid As DataGridView, column As String, value As String) As DataRow
        grid.ClearSelection()
        For Each row As DataGridViewRow In grid.Rows
            If Convert.ToString(row.Cells(column).Value) = value Then
                row.Selected = True
                Return DirectCast(row.DataBoundItem, DataRowView).Row
            End If
        Next
        Return Nothing
    End Function

End Module

' The window tests share one X connection, opened before their first window. Xvfb resets when its
' last client leaves, and Mono opens and closes a connection of its own first: a window made
' during that reset fails with "Could not open display".
<CollectionDefinition("Janelas")>
Public Class JanelasCollection
    Implements ICollectionFixture(Of XConnection)
End Class

Public Class XConnection
    <Runtime.InteropServices.DllImport("libX11")>
    Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function

    Public Sub New()
        For tentativa = 1 To 50
            If XOpenDisplay(IntPtr.Zero) <> IntPtr.Zero Then Return
            Threading.Thread.Sleep(100)
        Next
    End Sub
End Class

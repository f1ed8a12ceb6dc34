Imports System.Reflection
Imports System.Threading

''' <summary>
''' xUnit makes a fresh FormTests for each test, so the class1 instance in c is never carried from
''' one test to the next.
''' </summary>
Public Class FormTests
    Private ReadOnly c As New class1

    <Fact>
    Sub FieldDefWritesColumnDefinitions()
        ' The expected strings fix the exact SQL column text: precision and scale in parentheses,
        ' then NULL, then DEFAULT (0) for numerics or DEFAULT ('') for nvarchar; a numeric given
        ' no size comes out as (18,0).
        Assert.Equal("amount numeric (12,2) NULL DEFAULT (0)", New class1.FieldDef("amount", class1.FieldType.numeric, 12, 2).GetDef())
        Assert.Equal("total numeric (18,0) NULL DEFAULT (0)", New class1.FieldDef("total", class1.FieldType.numeric).GetDef())
        Assert.Equal("name nvarchar(50) COLLATE SQL_Latin1_General_CP1256_CI_AS NULL DEFAULT ('')", New class1.FieldDef("name", class1.FieldType.nvarchar, 50).GetDef())
        ' With False, GetDef is expected to leave out the DEFAULT clause even though "(1)" was
        ' supplied.
        Assert.Equal("ok bit NULL", New class1.FieldDef("ok", class1.FieldType.bit, 0, 0, "(1)").GetDef(False))
        Assert.Equal("", New class1.FieldDef("x", class1.FieldType.none).GetDef())
    End Sub

    <Fact>
    Sub SetFormWiresDateNumberAndChangedControls()
        ' The assertions below expect date handling on the box named tdate1 and digit-only input
        ' on the one named tnum1, so these names are part of the setup.
        Dim f As New Form, ok As New Button, tdate As New TextBox With {.Name = "tdate1"}, tnum As New TextBox With {.Name = "tnum1"}
        Dim box As New GroupBox, cm As New ComboBox, lab As New Label With {.Text = "x"}
        ' The text boxes, combo box and label sit inside a GroupBox, so the test also checks that
        ' SetForm, clearcontrols and enablecontrols reach nested controls.
        box.Controls.AddRange(New Control() {tdate, tnum, cm, lab})
        f.Controls.AddRange(New Control() {box, ok})
        c.SetForm(f, FormBorderStyle.FixedDialog, ok, Nothing, True)
        Assert.Equal(RightToLeft.Yes, f.RightToLeft)
        Assert.Same(ok, f.AcceptButton)
        Assert.Equal(class1.AuthorSt2, f.Text)
        Assert.Equal(10, cm.MaxDropDownItems)
        ' Letters and the comma are expected to be dropped as the text is set, so "1a2,3" becomes
        ' "123".
        tnum.Text = "1a2,3"
        Assert.Equal("123", tnum.Text)
        tdate.Text = "990512"
        ' OnLeave is protected, so reflection raises Leave without the box ever having focus; the
        ' six digits 990512 are expected to become 1399/05/12.
        GetType(Control).GetMethod("OnLeave", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tdate, New Object() {EventArgs.Empty})
        Assert.Equal("1399/05/12", tdate.Text)
        tnum.Modified = True
        Assert.True(c.ContentChanged(f))
        ' Closing a form that holds changed content is expected to raise a message box, which
        ' Dialogs records and closes; the form is still visible afterwards, so the close did not
        ' go through.
        Using d As New Dialogs
            f.Show()
            f.Close()
            Assert.Contains(d.Shown, Function(st) st.Contains("اطلاعات تغيير كرده است"))
        End Using
        Assert.True(f.Visible)
        c.SetControls2NotChanged(f)
        Assert.False(c.ContentChanged(f))
        ' With True, clearcontrols is expected to empty labels as well as text boxes.
        c.clearcontrols(f, True)
        Assert.Equal("", tnum.Text)
        Assert.Equal("", lab.Text)
        c.enablecontrols(box, False)
        Assert.False(cm.Enabled)
        f.Dispose()
    End Sub

    <Fact>
    Sub GetStringAndGetDateReturnWhatWasTyped()
        Dim value As String = "old"
        ' The handler puts the date text into the first text box of any window that has one and
        ' answers OK, and simply closes windows without one. GetString writes the typed text back
        ' into value, and GetDate stores it in DefDate1 as year, month and day digits, so
        ' 12/05/1399 becomes 13990512.
        Using d As New Dialogs(Sub(f)
                                   If Not f.Controls.OfType(Of TextBox)().Any() Then f.Close() : Return
                                   f.Controls.OfType(Of TextBox)().First().Text = "12/05/1399"
                                   f.DialogResult = DialogResult.OK
                               End Sub)
            Assert.True(c.GetString("name", value))
            Assert.True(c.GetDate(False, "date"))
        End Using
        Assert.Equal("12/05/1399", value)
        Assert.Equal("13990512", class1.DefDate1)
        Using d As New Dialogs
            c.act(New Form, Nothing, True)
            Assert.False(c.SetPageSetup())
            ' Dialogs has no action here and only closes each window, so GetString and msg see no
            ' OK and return False.
            Assert.Equal(2, d.Shown.Count)
            Assert.False(c.GetString("name", value))
            Assert.False(c.msg(class1.MsgKind.delete))
            Assert.Contains(d.Shown, Function(st) st.Contains("آيا گزينه انتخاب شده حذف شود؟"))
        End Using
    End Sub

    <Fact>
    Sub MenusStatusBarAndChildControls()
        Dim f As New Form, top As New MenuItem("file")
        ' Besides setting the item's text from the kind, addmenuitem is expected to add a
        ' StatusBar to the form whose first panel shows the shortcut and that text.
        c.addmenuitem(f, top, class1.MenuKind.save, Nothing, Shortcut.F2)
        Assert.Equal("ثبت", top.MenuItems(0).Text)
        Dim sb As StatusBar = c.getchildcontrol(f, "StatusBar")
        Assert.Equal("F2 : ثبت", sb.Panels(0).Text)
        c.ClearStatusBar(f)
        Assert.Equal(0, sb.Panels.Count)
        c.AddGetCodMoshGroupold(f, True)
        Assert.Equal(2, c.getchildcontrol(f, "GroupBox").Controls.OfType(Of TextBox)().Count())
        ' The status bar is removed before setformheight, so the client height is expected to
        ' match the group box height exactly.
        f.Controls.Remove(sb)
        f.Show()
        c.setformheight(f)
        Assert.Equal(c.getchildcontrol(f, "GroupBox").Height, f.ClientSize.Height)
        f.Dispose()
    End Sub

    <Fact>
    Sub MyThread2RunsAfterConfirmAndMyThreadRunsAgainAfterItEnds()
        Dim runs As Integer = 0
        Dim f As New Form, start As New Button, cancel As New Button
        f.Controls.AddRange(New Control() {start, cancel})
        Dim t As New MyThread2
        t.MakeThread(f, Sub() Interlocked.Increment(runs), start, cancel, "sure?")
        f.Show()
        Assert.False(cancel.Visible)
        Using d As New Dialogs
            ' MyThread2 asks for confirmation first; this message box is closed without an answer,
            ' so th1 is never started.
            start.PerformClick()
        End Using
        Assert.Equal(ThreadState.Unstarted, t.th1.ThreadState)
        ' This time the Yes button is clicked, which starts th1; Join waits for the work to end
        ' before runs is checked.
        Using d As New Dialogs(Sub(m) m.Controls.OfType(Of Button)().First(Function(b) b.Text = "Yes").PerformClick())
            start.PerformClick()
        End Using
        t.th1.Join()
        Assert.Equal(1, runs)
        Assert.False(start.Enabled)
        Assert.True(cancel.Visible)
        Dim again As New Button, t1 As New MyThread
        f.Controls.Add(again)
        ' MyThread has no confirmation step; two clicks half a second apart are expected to run
        ' the work twice, taking runs from 1 to 3, so a thread that has ended can be run again.
        t1.MakeThread(f, Sub() Interlocked.Increment(runs), again)
        For i = 1 To 2
            again.PerformClick()
            Thread.Sleep(500)
        Next
        Assert.Equal(3, runs)
        f.Dispose()
    End Sub

    <Fact>
    Sub ProgressWindowDisablesItsOwnerUntilClosed()
        Dim owner As New Form
        ' Creating the progress window disables its owner, and only close enables it again.
        Dim p As New ProgressWindow(owner, 3)
        Assert.False(owner.Enabled)
        Assert.True(p.updatebar("step"))
        p.close()
        Assert.True(owner.Enabled)
    End Sub

    <Fact>
    Sub RightToLeftViewsAskForMirroredLayout()
        ' &H400000 is the Win32 WS_EX_LAYOUTRTL extended style, read through the protected
        ' CreateParams property.
        Dim exstyle = Function(v As Control) CType(v.GetType().GetProperty("CreateParams", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(v), CreateParams).ExStyle And &H400000
        Dim lv As New RTLListView
        Assert.Equal(&H400000, exstyle(lv))
        lv.Mirrored = False
        Assert.Equal(0, exstyle(lv))
        Assert.Equal(&H400000, exstyle(New RightListView))
        Assert.Equal(&H400000, exstyle(New RightTreeView))
    End Sub
End Class

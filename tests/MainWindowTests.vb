''' <summary>
''' Checks the main window on a shown Form1 that is opened afresh for each test and disposed after
''' it. The tests cover how the panels are built, moving between panels with the selected and hover
''' colours, the borderless window's own buttons, cancelling the copies of panels 4 and 5 on close,
''' and the drive-choice dialog. Private controls are read by name through GetMember, events are
''' raised through Raise, and handlers are called through CallMethod.
''' </summary>
Public Class MainWindowTests
    Private form As Form1

    <SetUp>
    Public Sub OpenWindow()
        form = OpenForm1()
    End Sub

    <TearDown>
    Public Sub CloseWindow()
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Fetches a control by its member name, whether it is a plain field or a WithEvents property,
    ''' cast to the type the check needs.
    ''' </summary>
    Private Function Item(Of T As Control)(name As String) As T
        Return GetMember(Of T)(form, name)
    End Function

    <Test>
    Public Sub Start_BuildsEveryPanelAndShowsHomeInFront()
        Dim area = Screen.PrimaryScreen.WorkingArea
        Assert.AreEqual(FormBorderStyle.None, form.FormBorderStyle)
        ' There is a 20 % margin of the working area on each side: for a 1920-wide area CInt(384)
        ' * 2 = 768, so the window is 1152 wide; the height uses 15 %, so 1080 gives 1080 - 324 =
        ' 756.
        Assert.AreEqual(area.Width - CInt(area.Width * 0.2) * 2, form.Width)
        Assert.AreEqual(area.Height - CInt(area.Height * 0.15) * 2, form.Height)

        ' Each pair reads panel:control and checks that the control was placed inside that panel.
        For Each pair In {"Panel3:spinner3", "Panel3:txtItems3", "Panel3:lblLaunch3", "Panel4:spinner4", "Panel4:lblChooseDest4",
                          "Panel5:lblChooseDrive5", "Panel5:txtDest5", "Panel5:lblCancel5", "Panel6:lblChooseDrive", "Panel6:txtDrive", "Panel6:spinner"}
            Dim names = pair.Split(":"c)
            Assert.AreSame(Item(Of Panel)(names(0)), Item(Of Control)(names(1)).Parent, pair)
        Next
        Assert.AreEqual(Color.FromArgb(0, 120, 212), Item(Of CircularSpinner)("spinner3").SpinnerColor)

        Dim home = Item(Of Panel)("Panel2")
        Assert.IsTrue(home.Visible)
        ' Child index 0 is the front of the form's z-order, so home is drawn over the other
        ' panels.
        Assert.AreEqual(0, form.Controls.GetChildIndex(home))
        Assert.IsFalse(Item(Of Panel)("Panel3").Visible)
        Dim logo = Item(Of PictureBox)("PictureBox3")
        Assert.AreEqual((home.ClientSize.Width - logo.Width) \ 2, logo.Left)
        Assert.AreEqual(Color.FromArgb(0, 0, 192), Item(Of Label)("Label1").BackColor)
    End Sub

    <Test>
    Public Sub Navigation_ShowsOnePanelAndMovesTheSelectedColour()
        Raise(Item(Of Label)("Label2"), "OnClick")
        For Each name In {"Panel2", "Panel4", "Panel5", "Panel6"}
            Assert.IsFalse(Item(Of Panel)(name).Visible, name)
        Next
        Assert.IsTrue(Item(Of Panel)("Panel3").Visible)
        ' The clicked label takes the selected colour, and the previously selected Label1 goes
        ' back to the normal one.
        Assert.AreEqual(Color.FromArgb(0, 0, 192), Item(Of Label)("Label2").BackColor)
        Assert.AreEqual(Color.FromArgb(1, 119, 215), Item(Of Label)("Label1").BackColor)

        ' Hovering another label lights it; hovering the selected one leaves it selected.
        Dim other = Item(Of Label)("Label3")
        Raise(other, "OnMouseEnter")
        Assert.AreEqual(Color.FromArgb(0, 0, 192), other.BackColor)
        Raise(other, "OnMouseLeave")
        Assert.AreEqual(Color.FromArgb(1, 119, 215), other.BackColor)
        Raise(Item(Of Label)("Label2"), "OnMouseLeave")
        Assert.AreEqual(Color.FromArgb(0, 0, 192), Item(Of Label)("Label2").BackColor)

        ' Opening Panel4 hides a progress display left from an earlier copy.
        Item(Of CircularSpinner)("spinner4").Visible = True
        Raise(other, "OnClick")
        Assert.IsTrue(Item(Of Panel)("Panel4").Visible)
        Assert.IsFalse(Item(Of CircularSpinner)("spinner4").Visible)
    End Sub

    <Test>
    Public Sub WindowButtons_MaximizeThenRestore()
        ' Mono reads a shown window's state back from X11 and never reports a borderless window as
        ' maximized; this window is not shown, so its state is the form's own.
        Using hidden As New Form1()
            Dim maximize = GetMember(Of Label)(hidden, "lblMaximize")
            Raise(maximize, "OnClick")
            Assert.AreEqual(FormWindowState.Maximized, hidden.WindowState)
            Raise(maximize, "OnClick")
            Assert.AreEqual(FormWindowState.Normal, hidden.WindowState)
        End Using
        Raise(Item(Of Label)("lblClose"), "OnMouseEnter")
        Assert.AreEqual(Color.Red, Item(Of Label)("lblClose").BackColor)
    End Sub

    <Test>
    Public Sub Closing_CancelsTheRunningCopiesOfPanels4And5()
        Dim copy4 As New CancellationTokenSource(), copy5 As New CancellationTokenSource()
        SetMember(form, "cancellationTokenSource4", copy4)
        ' Each token source and busy flag is set as a running copy would leave it, with no copy
        ' actually running, so only the closing path can cancel them.
        SetMember(form, "isCopying4", True)
        SetMember(form, "cancellationTokenSource5", copy5)
        SetMember(form, "isCopying5", True)
        form.Close()
        Assert.IsTrue(copy4.IsCancellationRequested)
        Assert.IsTrue(copy5.IsCancellationRequested)
    End Sub

    <Test>
    Public Sub DriveSelection_ListsReadyDrivesAndOkReturnsTheRoot()
        Dim ready = DriveInfo.GetDrives().Where(Function(d) d.IsReady).ToList()
        Using dialog As New DriveSelectionForm1()
            dialog.Show()
            Dim list = GetMember(Of ListBox)(dialog, "lst")
            ' One entry per ready drive, and the first entry must match the first ready drive
            ' DriveInfo reports.
            Assert.AreEqual(ready.Count, list.Items.Count)
            Dim first = list.Items(0).ToString()
            Assert.That(first, Does.StartWith(ready(0).Name).And.EndsWith(")"))
            CallMethod(dialog, "BtnOK_Click", dialog, EventArgs.Empty)
            Assert.AreEqual(DialogResult.OK, dialog.DialogResult)
            ' The chosen root is the entry's first two characters plus a backslash: an entry
            ' starting with C:\ yields "C:" & "\" = C:\.
            Assert.AreEqual(first.Substring(0, 2) & "\", dialog.SelectedDrive)
        End Using
    End Sub
End Class

' Builds and runs three parallel copy panels on the form, suffixed 3, 4 and 5, each with its own
' selection labels, progress widgets, target percentage, stop flag and timer. The user picks a
' source drive, whose top-level entries become the item list, and a destination drive, and the
' launch label appears only once both read-only textboxes hold text. Progress can be reported from
' any thread through SetTargetProgress3 or SetTargetProgress4; it is clamped and then animated by
' a timer, and each tick re-runs the layout routine so the auto-sized percentage label stays
' centred on the spinner. Cancelling asks for confirmation, raises the stop flag, cancels the
' token source, stops the timer, kills robocopy processes and gives control back to the selection
' labels. Panel5 gets the same progress widgets, built by InitPanel5Controls.
Imports System.Threading
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' --- Copy panel controls ---
    Dim txtItems3 As TextBox
    Dim txtDest3 As TextBox
    Dim lblCancel3 As Label
    Dim lblChooseDrive3 As Label
    Dim lblChooseDest3 As Label
    Dim lblLaunch3 As Label
    ''' <summary>
    ''' Percentage the Panel3 bar is animating toward; it is written only through
    ''' SetTargetProgress3, so it stays between 0 and 100.
    ''' </summary>
    Dim targetPercent3 As Integer
    ''' <summary>
    ''' Starts as an empty list so it is never Nothing before a drive is chosen;
    ''' LblChooseItems3_Click replaces it with a new list on each choice.
    ''' </summary>
    Dim SelectedItems3 As New List(Of String)
    Dim spinner4 As CircularSpinner
    Dim progress4 As RoundedProgressBar
    Dim txtItems4 As TextBox
    Dim txtDest4 As TextBox
    Dim lblPercent4 As Label
    Dim lblTimeRemaining4 As Label
    Dim lblCancel4 As Label
    Dim lblChooseDrive4 As Label
    Dim lblChooseDest4 As Label
    Dim lblLaunch4 As Label
    Dim targetPercent4 As Integer
    Dim SelectedItems4 As New List(Of String)
    Dim spinner5 As CircularSpinner
    Dim progress5 As RoundedProgressBar
    Dim lblPercent5 As Label
    Dim lblTimeRemaining5 As Label
    ''' <summary>
    ''' The cancel handlers here only ever set these flags to True and never reset them.
    ''' </summary>
    Dim forceStopCopy3 As Boolean
    Dim forceStopCopy4 As Boolean
    Dim forceStopCopy5 As Boolean
    Dim targetPercent5 As Integer
    Dim targetPercent As Integer

    ' --- Panel3 ---
    ' Crée les contrôles de sélection du lecteur dans Panel3
    Private Sub CreatePanel3SelectionControls()
        ' The two 300x160 selector labels act as buttons through Cursors.Hand and the click and
        ' hover handlers attached at the end of this method.
        Me.lblChooseDrive3 = New System.Windows.Forms.Label With {
        .Text = "Choisir le" & vbCrLf & "lecteur Windows",
        .Font = New Font("Segoe UI", 14, FontStyle.Bold),
        .ForeColor = Me.Win11Blue,
        .AutoSize = False,
        .Width = 300,
        .Height = 160,
        .TextAlign = ContentAlignment.MiddleCenter,
        .Cursor = Cursors.Hand,
        .Name = "lblChooseDrive3"
    }
        Panel3.Controls.Add(Me.lblChooseDrive3)


        ' Read-only, so the drive path can only be filled by the selection dialog and cannot be
        ' typed.
        Me.txtItems3 = New System.Windows.Forms.TextBox With {
        .ReadOnly = True,
        .Width = 300,
        .Height = 32,
        .Font = New Font("Segoe UI", 11),
        .BorderStyle = BorderStyle.FixedSingle,
        .BackColor = Color.White,
        .ForeColor = Me.Win11Blue,
        .TextAlign = HorizontalAlignment.Center,
        .Name = "txtItems3"
    }



        Panel3.Controls.Add(Me.txtItems3)

        Me.lblChooseDest3 = New System.Windows.Forms.Label With {
        .Text = "Choisir le lecteur" & vbCrLf & "de destination",
        .Font = New Font("Segoe UI", 14, FontStyle.Bold),
        .ForeColor = Me.Win11Blue,
        .AutoSize = False,
        .Width = 300,
        .Height = 160,
        .TextAlign = ContentAlignment.MiddleCenter,
        .Cursor = Cursors.Hand,
        .Name = "lblChooseDest3"
    }
        Panel3.Controls.Add(Me.lblChooseDest3)


        Me.txtDest3 = New System.Windows.Forms.TextBox With {
        .ReadOnly = True,
        .Width = 300,
        .Height = 32,
        .Font = New Font("Segoe UI", 11),
        .BorderStyle = BorderStyle.FixedSingle,
        .BackColor = Color.White,
        .ForeColor = Me.Win11Blue,
        .TextAlign = HorizontalAlignment.Center,
        .Name = "txtDest3"
    }
        Panel3.Controls.Add(Me.txtDest3)

        ' Bouton Lancer
        Me.lblLaunch3 = New System.Windows.Forms.Label With {
        .Text = "Lancer",
        .Font = New Font("Segoe UI", 14, FontStyle.Bold),
        .AutoSize = False,
        .Width = 160,
        .Height = 44,
        .TextAlign = ContentAlignment.MiddleCenter,
        .ForeColor = Me.Win11Blue,
        .BackColor = Color.White,
        .Cursor = Cursors.Hand,
        .Visible = False,
        .Name = "lblLaunch3"
    }
        ' Hidden at creation; UpdateLaunchLabelVisibility3 shows it once both a source and a
        ' destination are set.
        Panel3.Controls.Add(Me.lblLaunch3)

        Me.lblCancel3 = New System.Windows.Forms.Label With {
        .Text = "Annuler",
        .Font = New Font("Segoe UI", 14, FontStyle.Bold),
        .AutoSize = False,
        .Width = 170,
        .Height = 44,
        .TextAlign = ContentAlignment.MiddleCenter,
        .ForeColor = Me.Win11Blue,
        .BackColor = Color.White,
        .Cursor = Cursors.Hand,
        .Visible = False,
        .Name = "lblCancel3"
    }
        ' Annuler sits in the same bottom-right spot as Lancer (see PositionPanel3Controls);
        ' lblCancel3_Click hides it and shows Lancer again, so the two swap in place.
        Panel3.Controls.Add(Me.lblCancel3)

        ' Handlers are attached with AddHandler rather than Handles because these controls are
        ' plain fields created at run time, not WithEvents members.
        AddHandler Me.lblChooseDrive3.Click, AddressOf Me.LblChooseItems3_Click
        AddHandler Me.lblChooseDest3.Click, AddressOf Me.LblChooseDest3_Click
        AddHandler Me.lblLaunch3.Click, AddressOf Me.LblLaunch3_Click
        AddHandler Me.lblCancel3.Click, AddressOf Me.lblCancel3_Click

        ' Both selectors share one pair of hover handlers, while Lancer and Annuler get inline
        ' lambdas that only switch between white and light grey.
        AddHandler Me.lblChooseDrive3.MouseEnter, AddressOf Me.Selector_MouseEnter
        AddHandler Me.lblChooseDrive3.MouseLeave, AddressOf Me.Selector_MouseLeave
        AddHandler Me.lblChooseDest3.MouseEnter, AddressOf Me.Selector_MouseEnter
        AddHandler Me.lblChooseDest3.MouseLeave, AddressOf Me.Selector_MouseLeave

        AddHandler Me.lblLaunch3.MouseEnter, Sub(s, e) Me.lblLaunch3.BackColor = Color.FromArgb(220, 220, 220)
        AddHandler Me.lblLaunch3.MouseLeave, Sub(s, e) Me.lblLaunch3.BackColor = Color.White

        AddHandler Me.lblCancel3.MouseEnter, Sub(s, e) Me.lblCancel3.BackColor = Color.FromArgb(220, 220, 220)
        AddHandler Me.lblCancel3.MouseLeave, Sub(s, e) Me.lblCancel3.BackColor = Color.White
    End Sub

    ' --- Panel3 ---
    ' Positionne les contrôles de sélection et de progression dans Panel3
    Private Sub PositionPanel3Controls()
        ' Returns early if the panel is missing or CreatePanel3SelectionControls has not run yet;
        ' only lblChooseDrive3 is checked, so the other selection controls are expected to exist
        ' whenever it does.
        If Me.Panel3 Is Nothing OrElse Me.lblChooseDrive3 Is Nothing Then Exit Sub
        Dim pcw = Me.Panel3.ClientSize.Width
        Dim pch = Me.Panel3.ClientSize.Height
        ' Two 300-pixel selectors with a 50-pixel gap, centred: in a 1000-pixel-wide panel
        ' leftStart is (1000 - 650) \ 2 = 175, and the destination column starts at 525. A panel
        ' narrower than 650 pixels gives a negative left edge.
        Dim totalWidth As Integer = 300 + 50 + 300
        Dim leftStart As Integer = (pcw - totalWidth) \ 2

        ' Selectors sit 250 pixels above the bottom edge: for a height of 600, topStart is 350 and
        ' each 160-pixel label spans 350 to 510.
        Dim topStart As Integer = pch - 150 - 100

        Me.lblChooseDrive3.Left = leftStart
        Me.lblChooseDrive3.Top = topStart

        Me.txtItems3.Left = leftStart
        ' Top minus height plus 100 puts the textbox 60 pixels above its label: with topStart 350
        ' it lands at 290, so the 32-pixel box ends at 322, clear of the label.
        Me.txtItems3.Top = Me.lblChooseDrive3.Top - Me.lblChooseDrive3.Height + 100

        Me.lblChooseDest3.Left = leftStart + 300 + 50
        Me.lblChooseDest3.Top = topStart

        Me.txtDest3.Left = leftStart + 300 + 50
        Me.txtDest3.Top = Me.lblChooseDest3.Top - Me.lblChooseDest3.Height + 100

        ' Lancer and Annuler are both pinned 20 pixels from the bottom-right corner.
        Me.lblLaunch3.Left = pcw - Me.lblLaunch3.Width - 20
        Me.lblLaunch3.Top = pch - Me.lblLaunch3.Height - 20

        Me.lblCancel3.Left = pcw - Me.lblCancel3.Width - 20
        Me.lblCancel3.Top = pch - Me.lblCancel3.Height - 20

        ' Each progress widget is placed only if it exists, so this layout also works before they
        ' are built. The spinner top is 15 % of the height, which is 90 for a 600-pixel panel.
        If Me.spinner3 IsNot Nothing Then
            Me.spinner3.Left = (pcw - Me.spinner3.Width) \ 2
            Me.spinner3.Top = CInt(pch * 0.15)
        End If
        If Me.progress3 IsNot Nothing Then
            Me.progress3.Left = (pcw - Me.progress3.Width) \ 2
            ' The bar goes 15 pixels below the spinner, or at a fixed 100 when there is no
            ' spinner: a 400-pixel spinner at 90 ends at 490, so the bar top is 505.
            Me.progress3.Top = If(Me.spinner3 IsNot Nothing, Me.spinner3.Bottom + 15, 100)
        End If
        ' The percentage label is auto-sized, so its width changes with its text. Centring from
        ' its current width is why the timer tick re-runs this layout after each text change, and
        ' BringToFront keeps it drawn over the spinner.
        If Me.lblPercent3 IsNot Nothing AndAlso Me.spinner3 IsNot Nothing Then
            Me.lblPercent3.Left = Me.spinner3.Left + (Me.spinner3.Width - Me.lblPercent3.Width) \ 2
            Me.lblPercent3.Top = Me.spinner3.Top + (Me.spinner3.Height - Me.lblPercent3.Height) \ 2
            Me.lblPercent3.BringToFront()
        End If
        ' The time label sits 10 pixels under the bar and is centred across the whole panel: with
        ' the bar ending at 515 it starts at 525.
        If Me.lblTimeRemaining3 IsNot Nothing AndAlso Me.progress3 IsNot Nothing Then
            Me.lblTimeRemaining3.Left = (pcw - Me.lblTimeRemaining3.Width) \ 2
            Me.lblTimeRemaining3.Top = Me.progress3.Bottom + 10
        End If
    End Sub
    Private Sub Panel3_Resize(sender As Object, e As EventArgs) Handles Panel3.Resize
        PositionPanel3Controls()
    End Sub

    Private Sub LblChooseItems3_Click(sender As Object, e As EventArgs)
        ' Using disposes the modal dialog whether or not it returned OK; cancelling the dialog
        ' leaves the previous source, item list and launch state untouched.
        Using dlg As New DriveSelectionForm()
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Me.txtItems3.Text = dlg.SelectedDrive
                ' Chaque fichier et dossier à la racine du lecteur est copié sous son propre nom.
                Me.SelectedItems3 = IO.Directory.GetFileSystemEntries(dlg.SelectedDrive).ToList()
                ' Re-evaluated after every choice because either selector can be picked first.
                UpdateLaunchLabelVisibility3()
            End If
        End Using
    End Sub


    Private Sub LblChooseDest3_Click(sender As Object, e As EventArgs)
        ' The destination is chosen with DriveSelectionForm1 while the source uses
        ' DriveSelectionForm; Panel4 uses the two dialogs the other way round. Only the drive text
        ' is stored here, with no item list.
        Using dlg As New DriveSelectionForm1()
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Me.txtDest3.Text = dlg.SelectedDrive
                UpdateLaunchLabelVisibility3()
            End If
        End Using
    End Sub

    Private Sub lblCancel3_Click(sender As Object, e As EventArgs)
        ' Nothing is stopped unless the user answers Yes.
        Dim res = MessageBox.Show(
        "Voulez-vous vraiment annuler la copie ?",
        "Confirmation",
        MessageBoxButtons.YesNo,
        MessageBoxIcon.Question)

        If res <> DialogResult.Yes Then
            Exit Sub
        End If

        ' The flag is raised and the token cancelled first. The timer is then stopped so the bar
        ' freezes, and the robocopy processes are ended last.
        forceStopCopy3 = True

        ' The token source can be Nothing when no copy has been started, hence the check; Cancel
        ' only signals and does not wait for anything to finish.
        If cancellationTokenSource3 IsNot Nothing Then cancellationTokenSource3.Cancel()

        progressTimer3.Stop()

        ' This call is not specific to Panel3; lblCancel4_Click makes the same call.
        KillRobocopyProcesses()

        ' The progress widgets are hidden, but lblTimeRemaining3 is left as it is so it can show
        ' the cancellation message set at the end.
        spinner3.Visible = False
        progress3.Visible = False
        lblPercent3.Visible = False
        lblCancel3.Visible = False
        lblLaunch3.Visible = True

        ' Re-enabling both selectors lets the user change the source or destination before
        ' launching again.
        lblChooseDrive3.Enabled = True
        lblChooseDest3.Enabled = True

        EnableNavigationLabels() ' Remettre les labels de navigation

        lblTimeRemaining3.Text = "Copie annulée"
    End Sub

    Private Sub UpdateLaunchLabelVisibility3()
        ' IsNullOrWhiteSpace treats empty or blank text as no choice. The check reads the
        ' textboxes, not SelectedItems3, so a drive with no entries still enables Lancer.
        Dim hasItems = Not String.IsNullOrWhiteSpace(txtItems3.Text)
        Dim hasDest = Not String.IsNullOrWhiteSpace(txtDest3.Text)
        lblLaunch3.Visible = hasItems AndAlso hasDest
    End Sub
    Private Sub SetTargetProgress3(value As Integer)
        ' Calls from a worker thread are redirected with BeginInvoke, which queues the same call
        ' on the UI thread and returns at once without waiting.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() SetTargetProgress3(value))
            Exit Sub
        End If
        ' Clamped to 0..100: a report of 130 becomes 100 and -5 becomes 0.
        targetPercent3 = Math.Max(0, Math.Min(100, value))
        ' The timer only needs starting when idle, because it stops itself once the bar reaches
        ' the target.
        If Not progressTimer3.Enabled Then progressTimer3.Start()
    End Sub
    Private Sub progressTimer3_Tick(sender As Object, e As EventArgs) Handles progressTimer3.Tick
        ' Upward moves take 2 points per tick while the gap exceeds 10 and 1 point otherwise. From
        ' 10 toward 30, the bar steps by 2 until it reaches 20 (gap 10), then by 1 until 30.
        ' Downward moves always take 1 point per tick, so a drop from 40 to 37 takes three ticks.
        If progress3.Value < targetPercent3 Then
            Dim step_ As Integer = 1
            Dim diff = targetPercent3 - progress3.Value
            If diff > 10 Then
                step_ = 2
            ElseIf diff > 5 Then
                step_ = 1
            End If
            progress3.Value = Math.Min(progress3.Value + step_, targetPercent3)
            lblPercent3.Text = $"{progress3.Value} %"
            ' Re-running the layout recentres the percentage label after its text, and so its
            ' auto-sized width, has changed.
            PositionPanel3Controls()
        ElseIf progress3.Value > targetPercent3 Then
            ' (optionnel : animation descendante)
            progress3.Value = Math.Max(progress3.Value - 1, targetPercent3)
            lblPercent3.Text = $"{progress3.Value} %"
            PositionPanel3Controls()
        Else
            ' When value and target are equal, the animation ends; the next call to
            ' SetTargetProgress3 restarts the timer.
            progressTimer3.Stop()
        End If
    End Sub

    ' --- Panel4 ---
    Private Sub InitPanel4Controls()
        ' Returns quietly if Panel4 is missing, leaving every Panel4 control field Nothing;
        ' PositionPanel4Controls then exits on its own Nothing check.
        If Panel4 Is Nothing Then Exit Sub

        ' Spinner circulaire 400x400 px
        spinner4 = New CircularSpinner()
        ' The 400x400 spinner, the 240x10 bar, the 35-point percentage label and the 600x40 time
        ' label all start hidden, so only the selection controls show at first.
        spinner4.Size = New Size(400, 400)
        spinner4.SpinnerColor = Win11Blue
        spinner4.Visible = False
        Panel4.Controls.Add(spinner4)

        ' Barre de progression 240x10 px
        progress4 = New RoundedProgressBar()
        progress4.Width = 240
        progress4.Height = 10
        progress4.Value = 0
        progress4.Visible = False
        Panel4.Controls.Add(progress4)

        ' Label pourcentage
        lblPercent4 = New Label()
        lblPercent4.Text = ""
        lblPercent4.Font = New Font("Segoe UI", 35, FontStyle.Bold)
        lblPercent4.ForeColor = Color.Black
        lblPercent4.AutoSize = True
        lblPercent4.BackColor = Color.Transparent
        lblPercent4.Visible = False
        Panel4.Controls.Add(lblPercent4)
        lblPercent4.BringToFront() ' <-- Place le label par-dessus les autres contrôles

        ' Label temps restant
        lblTimeRemaining4 = New Label()
        lblTimeRemaining4.Text = "Préparation de la copie..."
        lblTimeRemaining4.Font = New Font("Segoe UI", 12, FontStyle.Regular)
        lblTimeRemaining4.ForeColor = Color.Black
        lblTimeRemaining4.AutoSize = False
        lblTimeRemaining4.Height = 40
        lblTimeRemaining4.Width = 600
        lblTimeRemaining4.BackColor = Color.Transparent
        lblTimeRemaining4.TextAlign = ContentAlignment.MiddleCenter
        lblTimeRemaining4.Visible = False
        Panel4.Controls.Add(lblTimeRemaining4)

        ' Création des contrôles de sélection
        CreatePanel4SelectionControls()

        ' Positionnement initial
        PositionPanel4Controls()
    End Sub

    ''' <summary>
    ''' Same layout and wiring as the Panel3 selectors; only the first label's text and the dialogs
    ''' opened by the click handlers differ.
    ''' </summary>
    Private Sub CreatePanel4SelectionControls()
        Me.lblChooseDrive4 = New System.Windows.Forms.Label With {
    .Text = "Choisir le" & vbCrLf & "lecteur source",
    .Font = New Font("Segoe UI", 14, FontStyle.Bold),
    .ForeColor = Me.Win11Blue,
    .AutoSize = False,
    .Width = 300,
    .Height = 160,
    .TextAlign = ContentAlignment.MiddleCenter,
    .Cursor = Cursors.Hand,
    .Name = "lblChooseDrive4"
}
        Panel4.Controls.Add(Me.lblChooseDrive4)

        Me.txtItems4 = New System.Windows.Forms.TextBox With {
    .ReadOnly = True,
    .Width = 300,
    .Height = 32,
    .Font = New Font("Segoe UI", 11),
    .BorderStyle = BorderStyle.FixedSingle,
    .BackColor = Color.White,
    .ForeColor = Me.Win11Blue,
    .TextAlign = HorizontalAlignment.Center,
    .Name = "txtItems4"
}
        Panel4.Controls.Add(Me.txtItems4)

        Me.lblChooseDest4 = New System.Windows.Forms.Label With {
    .Text = "Choisir le lecteur" & vbCrLf & "de destination",
    .Font = New Font("Segoe UI", 14, FontStyle.Bold),
    .ForeColor = Me.Win11Blue,
    .AutoSize = False,
    .Width = 300,
    .Height = 160,
    .TextAlign = ContentAlignment.MiddleCenter,
    .Cursor = Cursors.Hand,
    .Name = "lblChooseDest4"
}
        Panel4.Controls.Add(Me.lblChooseDest4)

        Me.txtDest4 = New System.Windows.Forms.TextBox With {
    .ReadOnly = True,
    .Width = 300,
    .Height = 32,
    .Font = New Font("Segoe UI", 11),
    .BorderStyle = BorderStyle.FixedSingle,
    .BackColor = Color.White,
    .ForeColor = Me.Win11Blue,
    .TextAlign = HorizontalAlignment.Center,
    .Name = "txtDest4"
}
        Panel4.Controls.Add(Me.txtDest4)

        Me.lblLaunch4 = New System.Windows.Forms.Label With {
        .Text = "Lancer",
        .Font = New Font("Segoe UI", 14, FontStyle.Bold),
        .AutoSize = False,
        .Width = 160,
        .Height = 44,
        .TextAlign = ContentAlignment.MiddleCenter,
        .ForeColor = Me.Win11Blue,
        .BackColor = Color.White,
        .Cursor = Cursors.Hand,
        .Visible = False,
        .Name = "lblLaunch4"
    }
        Panel4.Controls.Add(Me.lblLaunch4)

        ' Bouton Annuler
        Me.lblCancel4 = New System.Windows.Forms.Label With {
        .Text = "Annuler",
        .Font = New Font("Segoe UI", 14, FontStyle.Bold),
        .AutoSize = False,
        .Width = 170,
        .Height = 44,
        .TextAlign = ContentAlignment.MiddleCenter,
        .ForeColor = Me.Win11Blue,
        .BackColor = Color.White,
        .Cursor = Cursors.Hand,
        .Visible = False,
        .Name = "lblCancel4"
    }
        Panel4.Controls.Add(Me.lblCancel4)

        AddHandler Me.lblChooseDrive4.Click, AddressOf Me.LblChooseItems4_Click
        AddHandler Me.lblChooseDest4.Click, AddressOf Me.LblChooseDest4_Click
        AddHandler Me.lblLaunch4.Click, AddressOf Me.LblLaunch4_Click
        AddHandler Me.lblCancel4.Click, AddressOf Me.lblCancel4_Click

        ' Ajout des gestionnaires pour le clic et l'effet hover sur les labels cliquables de Panel4
        AddHandler Me.lblChooseDrive4.MouseEnter, AddressOf Me.Selector_MouseEnter
        AddHandler Me.lblChooseDrive4.MouseLeave, AddressOf Me.Selector_MouseLeave
        AddHandler Me.lblChooseDest4.MouseEnter, AddressOf Me.Selector_MouseEnter
        AddHandler Me.lblChooseDest4.MouseLeave, AddressOf Me.Selector_MouseLeave

        AddHandler Me.lblLaunch4.MouseEnter, Sub(s, e) Me.lblLaunch4.BackColor = Color.FromArgb(220, 220, 220)
        AddHandler Me.lblLaunch4.MouseLeave, Sub(s, e) Me.lblLaunch4.BackColor = Color.White

        AddHandler Me.lblCancel4.MouseEnter, Sub(s, e) Me.lblCancel4.BackColor = Color.FromArgb(220, 220, 220)
        AddHandler Me.lblCancel4.MouseLeave, Sub(s, e) Me.lblCancel4.BackColor = Color.White
    End Sub

    ' --- Panel4 ---
    ' Positionne les contrôles de sélection et de progression dans Panel4
    Private Sub PositionPanel4Controls()
        ' Same arithmetic as PositionPanel3Controls, applied to the Panel4 controls and client
        ' size, with the same Nothing guards on each progress widget.
        If Me.Panel4 Is Nothing OrElse Me.lblChooseDrive4 Is Nothing Then Exit Sub
        Dim pcw = Me.Panel4.ClientSize.Width
        Dim pch = Me.Panel4.ClientSize.Height
        Dim totalWidth As Integer = 300 + 50 + 300
        Dim leftStart As Integer = (pcw - totalWidth) \ 2

        Dim topStart As Integer = pch - 150 - 100

        Me.lblChooseDrive4.Left = leftStart
        Me.lblChooseDrive4.Top = topStart

        Me.txtItems4.Left = leftStart
        Me.txtItems4.Top = Me.lblChooseDrive4.Top - Me.lblChooseDrive4.Height + 100

        Me.lblChooseDest4.Left = leftStart + 300 + 50
        Me.lblChooseDest4.Top = topStart

        Me.txtDest4.Left = leftStart + 300 + 50
        Me.txtDest4.Top = Me.lblChooseDest4.Top - Me.lblChooseDest4.Height + 100

        Me.lblLaunch4.Left = pcw - Me.lblLaunch4.Width - 20
        Me.lblLaunch4.Top = pch - Me.lblLaunch4.Height - 20

        Me.lblCancel4.Left = pcw - Me.lblCancel4.Width - 20
        Me.lblCancel4.Top = pch - Me.lblCancel4.Height - 20

        If Me.spinner4 IsNot Nothing Then
            Me.spinner4.Left = (pcw - Me.spinner4.Width) \ 2
            Me.spinner4.Top = CInt(pch * 0.15)
        End If
        If Me.progress4 IsNot Nothing Then
            Me.progress4.Left = (pcw - Me.progress4.Width) \ 2
            Me.progress4.Top = If(Me.spinner4 IsNot Nothing, Me.spinner4.Bottom + 15, 100)
        End If
        If Me.lblPercent4 IsNot Nothing AndAlso Me.spinner4 IsNot Nothing Then
            Me.lblPercent4.Left = Me.spinner4.Left + (Me.spinner4.Width - Me.lblPercent4.Width) \ 2
            Me.lblPercent4.Top = Me.spinner4.Top + (Me.spinner4.Height - Me.lblPercent4.Height) \ 2
            Me.lblPercent4.BringToFront()
        End If
        If Me.lblTimeRemaining4 IsNot Nothing AndAlso Me.progress4 IsNot Nothing Then
            Me.lblTimeRemaining4.Left = (pcw - Me.lblTimeRemaining4.Width) \ 2
            Me.lblTimeRemaining4.Top = Me.progress4.Bottom + 10
        End If
    End Sub
    Private Sub Panel4_Resize(sender As Object, e As EventArgs) Handles Panel4.Resize
        PositionPanel4Controls()
    End Sub

    ''' <summary>
    ''' The source comes from DriveSelectionForm1 here, and its top-level entries become
    ''' SelectedItems4, replacing any earlier list.
    ''' </summary>
    Private Sub LblChooseItems4_Click(sender As Object, e As EventArgs)
        Using dlg As New DriveSelectionForm1()
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Me.txtItems4.Text = dlg.SelectedDrive
                Me.SelectedItems4 = IO.Directory.GetFileSystemEntries(dlg.SelectedDrive).ToList()
                UpdateLaunchLabelVisibility4()
            End If
        End Using
    End Sub

    Private Sub LblChooseDest4_Click(sender As Object, e As EventArgs)
        ' The destination comes from DriveSelectionForm, the dialog Panel3 uses for its source.
        Using dlg As New DriveSelectionForm()
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Me.txtDest4.Text = dlg.SelectedDrive
                UpdateLaunchLabelVisibility4()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same confirm-then-stop sequence as lblCancel3_Click, using the Panel4 flag, token source,
    ''' timer and widgets.
    ''' </summary>
    Private Sub lblCancel4_Click(sender As Object, e As EventArgs)
        Dim res = MessageBox.Show(
        "Voulez-vous vraiment annuler la copie ?",
        "Confirmation",
        MessageBoxButtons.YesNo,
        MessageBoxIcon.Question)

        If res <> DialogResult.Yes Then
            Exit Sub
        End If

        forceStopCopy4 = True

        If cancellationTokenSource4 IsNot Nothing Then cancellationTokenSource4.Cancel()

        progressTimer4.Stop()
        KillRobocopyProcesses()

        spinner4.Visible = False
        progress4.Visible = False
        lblPercent4.Visible = False
        lblCancel4.Visible = False
        lblLaunch4.Visible = True

        lblChooseDrive4.Enabled = True
        lblChooseDest4.Enabled = True

        EnableNavigationLabels() ' Remettre les labels de navigation

        lblTimeRemaining4.Text = "Copie annulée"
    End Sub

    Private Sub UpdateLaunchLabelVisibility4()
        Dim hasItems = Not String.IsNullOrWhiteSpace(txtItems4.Text)
        Dim hasDest = Not String.IsNullOrWhiteSpace(txtDest4.Text)
        lblLaunch4.Visible = hasItems AndAlso hasDest
    End Sub
    ''' <summary>
    ''' Same thread marshalling and 0..100 clamp as SetTargetProgress3, applied to targetPercent4
    ''' and progressTimer4.
    ''' </summary>
    Private Sub SetTargetProgress4(value As Integer)
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() SetTargetProgress4(value))
            Exit Sub
        End If
        targetPercent4 = Math.Max(0, Math.Min(100, value))
        If Not progressTimer4.Enabled Then progressTimer4.Start()
    End Sub
    Private Sub progressTimer4_Tick(sender As Object, e As EventArgs) Handles progressTimer4.Tick
        ' Same stepping as the Panel3 tick (2 points while the gap exceeds 10, then 1, and 1 point
        ' downward); each change re-runs PositionPanel4Controls.
        If progress4.Value < targetPercent4 Then
            Dim step_ As Integer = 1
            Dim diff = targetPercent4 - progress4.Value
            If diff > 10 Then
                step_ = 2
            ElseIf diff > 5 Then
                step_ = 1
            End If
            progress4.Value = Math.Min(progress4.Value + step_, targetPercent4)
            lblPercent4.Text = $"{progress4.Value} %"
            PositionPanel4Controls()
        ElseIf progress4.Value > targetPercent4 Then
            ' (optionnel : animation descendante)
            progress4.Value = Math.Max(progress4.Value - 1, targetPercent4)
            lblPercent4.Text = $"{progress4.Value} %"
            PositionPanel4Controls()
        Else
            progressTimer4.Stop()
        End If
    End Sub

    ' --- Panel5 ---
    Private Sub InitPanel5Controls()
        ' Builds the Panel5 spinner, bar and labels with the same sizes as Panel4, then creates
        ' the selection controls and lays everything out. Layout comes last so the widgets already
        ' exist when they are positioned.
        If Panel5 Is Nothing Then Exit Sub
        ' Spinner circulaire 400x400 px
        spinner5 = New CircularSpinner()
        spinner5.Size = New Size(400, 400)
        spinner5.SpinnerColor = Win11Blue
        spinner5.Visible = False
        Panel5.Controls.Add(spinner5)
        ' Barre de progression 240x10 px
        progress5 = New RoundedProgressBar()
        progress5.Width = 240
        progress5.Height = 10
        progress5.Value = 0
        progress5.Visible = False
        Panel5.Controls.Add(progress5)
        ' Label pourcentage 
        lblPercent5 = New Label()
        lblPercent5.Text = ""
        lblPercent5.Font = New Font("Segoe UI", 35, FontStyle.Bold)
        lblPercent5.ForeColor = Color.Black
        lblPercent5.AutoSize = True
        lblPercent5.BackColor = Color.Transparent
        lblPercent5.Visible = False
        Panel5.Controls.Add(lblPercent5)
        lblPercent5.BringToFront() ' <-- Place le label par-dessus les autres contrôles
        ' Label temps restant
        lblTimeRemaining5 = New Label()
        lblTimeRemaining5.Text = "Préparation de la copie..."
        lblTimeRemaining5.Font = New Font("Segoe UI", 12, FontStyle.Regular)
        lblTimeRemaining5.ForeColor = Color.Black
        lblTimeRemaining5.AutoSize = False
        lblTimeRemaining5.Height = 40
        lblTimeRemaining5.Width = 600
        lblTimeRemaining5.BackColor = Color.Transparent
        lblTimeRemaining5.TextAlign = ContentAlignment.MiddleCenter
        lblTimeRemaining5.Visible = False
        Panel5.Controls.Add(lblTimeRemaining5)
        ' Création des contrôles de sélection
        CreatePanel5SelectionControls()
        ' Positionnement initial
        PositionPanel5Controls()
    End Sub
End Class

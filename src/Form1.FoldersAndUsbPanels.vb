' Builds and runs two panels of the form: panel 5 lets the user pick items and a destination drive
' for a copy, and panel 6 lets the user pick a USB drive for a creation job. Selection dialogs
' fill read-only text boxes, and TextChanged handlers show the Launch label only when every
' required box is non-blank. Progress reaches the screen through SetTargetProgress and
' SetTargetProgress5, which move to the UI thread, clamp the value to 0–100 and start a timer
' whose ticks walk the bar toward that target. After a Yes confirmation, the cancel handlers stop
' the timer and the external processes, restore the pre-launch controls and re-enable the
' navigation labels that switch panels. Shared helpers measure sizes and free space and build
' names that do not collide.
Imports System.IO
Imports System.Threading
Imports System.Security.Principal  ' Pour les identités Windows

Partial Public Class Form1
    Inherits Form

#Region "panel 5 copy"

    ''' <summary>
    ''' Creates panel 5's selection labels, read-only text boxes and the Launch/Cancel labels, then
    ''' wires their events; it must run before PositionPanel5Controls, whose guard exits while
    ''' lblChooseDrive5 is still Nothing.
    ''' </summary>
    Private Sub CreatePanel5SelectionControls()
        lblChooseDrive5 = New Label() With {
            .Text = "Choisir les éléments" & vbCrLf & "à copier",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Win11Blue,
            .AutoSize = False,
            .Width = 300,
            .Height = 160,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Cursor = Cursors.Hand,
            .Name = "lblChooseDrive5"
        }
        ' Each control is added to Panel5 right after it is built, so positioning code always
        ' finds it parented to the panel it measures.
        Panel5.Controls.Add(lblChooseDrive5)

        ' Zone de texte pour afficher les éléments sélectionnés
        txtItems5 = New TextBox() With {
            .ReadOnly = True,
            .Width = 300,
            .Height = 32,
            .Font = New Font("Segoe UI", 11),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .ForeColor = Win11Blue,
            .Name = "txtItems5",
            .TextAlign = HorizontalAlignment.Center
        }
        ' Read-only, so it changes only through LblChooseItems5_Click, and that change raises
        ' TextChanged.
        Panel5.Controls.Add(txtItems5)

        ' Label pour choisir l'emplacement de destination
        lblChooseDest5 = New Label() With {
            .Text = "Choisir le lecteur" & vbCrLf & "de destination",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Win11Blue,
            .AutoSize = False,
            .Width = 300,
            .Height = 160,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Cursor = Cursors.Hand,
            .Name = "lblChooseDest5"
        }
        Panel5.Controls.Add(lblChooseDest5)

        ' Zone de texte pour afficher le lecteur de destination
        txtDest5 = New TextBox() With {
            .ReadOnly = True,
            .Width = 300,
            .Height = 32,
            .Font = New Font("Segoe UI", 11),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .ForeColor = Win11Blue,
            .Name = "txtDest5",
            .TextAlign = HorizontalAlignment.Center
        }
        ' Filled only from the destination dialog; a blank value keeps Launch hidden.
        Panel5.Controls.Add(txtDest5)

        ' Même style pour "Lancer" et "Annuler" que dans panel6
        lblLaunch5 = New Label() With {
            .Text = "Lancer",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .AutoSize = False,
            .Width = 160,
            .Height = 44,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Win11Blue,
            .BackColor = Color.White,
            .Cursor = Cursors.Hand,
            .Visible = False,
            .Name = "lblLaunch5"
        }

        ' Launch and Cancel are both hidden at first and get the same bottom-right spot in
        ' PositionPanel5Controls, so only one should be visible at a time; lblCancel5_Click swaps
        ' them back.
        lblCancel5 = New Label() With {
            .Text = "Annuler",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .AutoSize = False,
            .Width = 170,
            .Height = 44,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Win11Blue,
            .BackColor = Color.White,
            .Cursor = Cursors.Hand,
            .Visible = False,
            .Name = "lblCancel5"
        }

        ' Boutons Lancer / Annuler dans Panel5
        Panel5.Controls.Add(lblLaunch5)
        ' Both labels are added after the selectors, so they sit above them in the panel's
        ' z-order.
        Panel5.Controls.Add(lblCancel5)

        ' Gestionnaires d'événements pour les labels de sélection
        AddHandler lblChooseDrive5.Click, AddressOf LblChooseItems5_Click
        ' The destination label opens a drive dialog and the items label opens an item dialog;
        ' both then recheck whether Launch can be shown.
        AddHandler lblChooseDest5.Click, AddressOf LblChooseDest5_Click
        ' The Launch handler is wired here, and this cancel handler undoes the running state it
        ' creates.
        AddHandler lblLaunch5.Click, AddressOf LblLaunch5_Click
        AddHandler lblCancel5.Click, AddressOf lblCancel5_Click

        ' Both boxes share one handler because Launch depends on the pair, not on either box
        ' alone.
        AddHandler txtItems5.TextChanged, AddressOf TextBoxes5_TextChanged
        AddHandler txtDest5.TextChanged, AddressOf TextBoxes5_TextChanged

        ' Gestionnaires d'événements pour le survol des boutons
        AddHandler lblChooseDrive5.MouseEnter, AddressOf Selector_MouseEnter
        AddHandler lblChooseDrive5.MouseLeave, AddressOf Selector_MouseLeave
        AddHandler lblChooseDest5.MouseEnter, AddressOf Selector_MouseEnter
        AddHandler lblChooseDest5.MouseLeave, AddressOf Selector_MouseLeave
        AddHandler lblLaunch5.MouseEnter, AddressOf LblLaunch5_MouseEnter
        AddHandler lblLaunch5.MouseLeave, AddressOf LblLaunch5_MouseLeave
        AddHandler lblCancel5.MouseEnter, AddressOf lblCancel5_MouseEnter
        AddHandler lblCancel5.MouseLeave, AddressOf lblCancel5_MouseLeave
    End Sub

    ''' <summary>
    ''' Lays out panel 5 from its current client size; it runs on every resize and on every progress
    ''' tick, so it has to stay cheap and free of side effects beyond placement.
    ''' </summary>
    Private Sub PositionPanel5Controls()
        ' Resize can fire before the controls exist; checking the first label created stands for
        ' the whole group.
        If Panel5 Is Nothing OrElse lblChooseDrive5 Is Nothing Then Exit Sub

        Dim panelWidth = Panel5.ClientSize.Width
        Dim panelHeight = Panel5.ClientSize.Height

        ' Sélection des éléments (gauche)
        Dim leftPos = (panelWidth - 650) \ 2
        Dim topPos = panelHeight - 250
        lblChooseDrive5.Left = leftPos
        lblChooseDrive5.Top = topPos
        txtItems5.Left = leftPos
        ' With the 160 px label height this is topPos − 60, which puts the text box 60 px above
        ' its label's top edge.
        txtItems5.Top = lblChooseDrive5.Top - lblChooseDrive5.Height + 100

        ' Sélection de la destination (droite)
        lblChooseDest5.Left = leftPos + 350
        lblChooseDest5.Top = topPos
        txtDest5.Left = leftPos + 350
        txtDest5.Top = lblChooseDest5.Top - lblChooseDest5.Height + 100

        ' Boutons Lancer / Annuler en bas à droite
        lblLaunch5.Left = panelWidth - lblLaunch5.Width - 20
        lblLaunch5.Top = panelHeight - lblLaunch5.Height - 20
        lblCancel5.Left = panelWidth - lblCancel5.Width - 20
        lblCancel5.Top = panelHeight - lblCancel5.Height - 20

        ' Spinner et progression au centre
        If spinner5 IsNot Nothing Then
            spinner5.Left = (panelWidth - spinner5.Width) \ 2
            spinner5.Top = CInt(panelHeight * 0.15)
        End If
        If progress5 IsNot Nothing Then
            progress5.Left = (panelWidth - progress5.Width) \ 2
            ' The bar sits 15 px under the spinner, or at a fixed 100 px from the top when there
            ' is no spinner.
            progress5.Top = If(spinner5 IsNot Nothing, spinner5.Bottom + 15, 100)
        End If
        If lblPercent5 IsNot Nothing AndAlso spinner5 IsNot Nothing Then
            ' Centres the percent label inside the spinner; since it is measured again on each
            ' call, changes in the text width are picked up.
            lblPercent5.Left = spinner5.Left + (spinner5.Width - lblPercent5.Width) \ 2
            lblPercent5.Top = spinner5.Top + (spinner5.Height - lblPercent5.Height) \ 2
            ' Keeps the percent text drawn over the spinner, which covers the same area.
            lblPercent5.BringToFront()
        End If

        ' Temps restant centré
        If lblTimeRemaining5 IsNot Nothing AndAlso progress5 IsNot Nothing Then
            ' Centred from its current width, so a new message only stays centred once this method
            ' runs again.
            lblTimeRemaining5.Left = (panelWidth - lblTimeRemaining5.Width) \ 2
            lblTimeRemaining5.Top = progress5.Bottom + 10
        End If
    End Sub

    Private Sub Panel5_Resize(sender As Object, e As EventArgs) Handles Panel5.Resize
        PositionPanel5Controls()
    End Sub

    ''' <summary>
    ''' Cancelling the dialog leaves the earlier selection and text untouched.
    ''' </summary>
    Private Sub LblChooseItems5_Click(sender As Object, e As EventArgs)
        Using itemSelectionForm = New ItemsSelectionForm()
            If itemSelectionForm.ShowDialog(Me) = DialogResult.OK Then
                ' ToList copies the paths into the form's list, which survives after the Using
                ' block disposes the dialog.
                SelectedItems5 = itemSelectionForm.SelectedPaths.ToList()
                ' Two paths C:\A and C:\B show as "C:\A | C:\B"; setting the text also raises
                ' TextChanged.
                txtItems5.Text = String.Join(" | ", SelectedItems5)
                ' Called directly as well as through TextChanged, so visibility is right even when
                ' the new text equals the old one and no event fires.
                UpdateLaunchLabelVisibility5()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only the drive string is kept; the dialog is disposed as soon as the Using block ends.
    ''' </summary>
    Private Sub LblChooseDest5_Click(sender As Object, e As EventArgs)
        Using driveSelectionForm = New DriveSelectionForm()
            If driveSelectionForm.ShowDialog(Me) = DialogResult.OK Then
                txtDest5.Text = driveSelectionForm.SelectedDrive
                UpdateLaunchLabelVisibility5()
            End If
        End Using
    End Sub

    Private Sub TextBoxes5_TextChanged(sender As Object, e As EventArgs)
        UpdateLaunchLabelVisibility5()
    End Sub

    ''' <summary>
    ''' Whitespace-only text counts as empty; this only shows or hides Launch and never touches
    ''' Cancel.
    ''' </summary>
    Private Sub UpdateLaunchLabelVisibility5()
        Dim itemsSelected As Boolean = Not String.IsNullOrWhiteSpace(txtItems5.Text)
        Dim destSelected As Boolean = Not String.IsNullOrWhiteSpace(txtDest5.Text)

        lblLaunch5.Visible = itemsSelected AndAlso destSelected
    End Sub

    ''' <summary>
    ''' After a Yes, the stop flag and token are set before the robocopy processes are killed, and
    ''' the UI is then returned to its pre-launch state.
    ''' </summary>
    Private Sub lblCancel5_Click(sender As Object, e As EventArgs)
        Dim result = MessageBox.Show("Voulez-vous vraiment annuler la copie ?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
            forceStopCopy5 = True
            ' The token source is checked for Nothing because Cancel can be clicked when no token
            ' source has been created.
            If cancellationTokenSource5 IsNot Nothing Then cancellationTokenSource5.Cancel()
            progressTimer5.Stop()
            ' Runs on the UI thread, so its 100 ms sleep briefly blocks the form.
            KillRobocopyProcesses()
            spinner5.Visible = False
            progress5.Visible = False
            lblPercent5.Visible = False
            lblCancel5.Visible = False
            lblLaunch5.Visible = True
            lblChooseDrive5.Enabled = True
            lblChooseDest5.Enabled = True
            EnableNavigationLabels()
            ' The label keeps its last position, so the new text is not re-centred until
            ' PositionPanel5Controls runs again.
            lblTimeRemaining5.Text = "Copie annulée"
        End If
    End Sub

    ' Survol des boutons Lancer / Annuler : gris clair au survol, blanc en sortie, comme dans panel3
    Private Sub LblLaunch5_MouseEnter(sender As Object, e As EventArgs)
        ' Same grey (220, 220, 220) as Cancel, and MouseLeave puts white back.
        lblLaunch5.BackColor = Color.FromArgb(220, 220, 220)
    End Sub

    Private Sub LblLaunch5_MouseLeave(sender As Object, e As EventArgs)
        lblLaunch5.BackColor = Color.White
    End Sub

    Private Sub lblCancel5_MouseEnter(sender As Object, e As EventArgs)
        lblCancel5.BackColor = Color.FromArgb(220, 220, 220)
    End Sub

    Private Sub lblCancel5_MouseLeave(sender As Object, e As EventArgs)
        lblCancel5.BackColor = Color.White
    End Sub

    ''' <summary>
    ''' Can be called from any thread: BeginInvoke queues the call on the UI thread without waiting,
    ''' and the re-entered call then takes the other branch.
    ''' </summary>
    Private Sub SetTargetProgress5(value As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() SetTargetProgress5(value)))
            Return
        End If
        ' Clamped, so 130 becomes 100 and −5 becomes 0, which keeps the tick logic inside the
        ' bar's range.
        targetPercent5 = Math.Max(0, Math.Min(100, value))
        ' If the timer is already running, the new target is simply picked up by the next tick.
        If Not progressTimer5.Enabled Then
            progressTimer5.Start()
        End If
    End Sub

    ''' <summary>
    ''' Moves the bar one step per tick toward targetPercent5 and stops the timer once the two are
    ''' equal.
    ''' </summary>
    Private Sub progressTimer5_Tick(sender As Object, e As EventArgs) Handles progressTimer5.Tick
        If progress5.Value < targetPercent5 Then
            Dim [step] As Integer = 1
            Dim diff = targetPercent5 - progress5.Value
            ' The step is 2 when the gap is over 10 and 1 otherwise; for example, value 40 and
            ' target 55 give a gap of 15, so the bar moves to 42.
            If diff > 10 Then [step] = 2 Else If diff > 5 Then [step] = 1
            ' Math.Min keeps a 2-point step from passing the target, so 59 with target 60 ends at
            ' 60.
            progress5.Value = Math.Min(progress5.Value + [step], targetPercent5)
            lblPercent5.Text = $"{progress5.Value} %"
            ' The percent text width can change, as from "9 %" to "10 %", so the layout is redone
            ' to keep it centred.
            PositionPanel5Controls()
        ElseIf progress5.Value > targetPercent5 Then
            ' A lower target, for example after a restart, is followed down one point per tick.
            progress5.Value = Math.Max(progress5.Value - 1, targetPercent5)
            lblPercent5.Text = $"{progress5.Value} %"
            PositionPanel5Controls()
        Else
            ' Stopping here means nothing moves until SetTargetProgress5 starts the timer again
            ' with a new target.
            progressTimer5.Stop()
        End If
    End Sub

#End Region

#Region "panel 6 copy"

    ''' <summary>
    ''' Builds the progress widgets first and the selection controls second, then lays them all out;
    ''' positioning must come last because its guard needs lblChooseDrive.
    ''' </summary>
    Private Sub InitPanel6Controls()
        ' Initialisation du spinner UC (panel 6)
        If Panel6 Is Nothing Then Exit Sub

        ' Created hidden at 400×400, and the percent label is centred on it.
        spinner = New CircularSpinner() With {
            .Size = New Size(400, 400),
            .SpinnerColor = Win11Blue,
            .Visible = False
        }
        Panel6.Controls.Add(spinner)

        ' Barre de progression (panel 6)
        progress = New RoundedProgressBar() With {
                .Width = 240,
                .Height = 10,
                .Value = 0,
                .Visible = False
            }
        ' The bar starts at 0 and hidden, so the first ticks count up from zero.
        Panel6.Controls.Add(progress)

        lblPercent = New Label() With {
            .Text = "",
            .Font = New Font("Segoe UI", 35, FontStyle.Bold),
            .ForeColor = Color.Black,
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Visible = False
        }
        Panel6.Controls.Add(lblPercent)
        ' Added after the spinner and brought to the front so its text stays visible over the
        ' spinner.
        lblPercent.BringToFront()

        ' AutoSize makes its width follow the text, and PositionPanel6Controls centres it from
        ' that width.
        lblTimeRemaining = New Label() With {
            .Text = "Création de la clé usb, un instant...",
            .Font = New Font("Segoe UI", 12),
            .ForeColor = Color.Black,
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Visible = False
        }
        Panel6.Controls.Add(lblTimeRemaining)

        ' Contrôles de type "popup" pour le Panel 6
        CreatePanel6SelectionControls()

        ' Initial positioning
        PositionPanel6Controls()
    End Sub

    ''' <summary>
    ''' Sets up panel 6's single drive selector, its read-only box and the Launch/Cancel labels,
    ''' with the same hidden-start pattern as panel 5.
    ''' </summary>
    Private Sub CreatePanel6SelectionControls()
        lblChooseDrive = New Label() With {
            .Text = "Choisir le lecteur" & vbCrLf & "où se trouve votre clé USB" & vbCrLf & "et cliquez sur Lancer",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .ForeColor = Win11Blue,
            .AutoSize = False,
            .Width = 500,
            .Height = 160,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Cursor = Cursors.Hand,
            .Name = "lblChooseDrive"
        }
        Panel6.Controls.Add(lblChooseDrive)

        ' Zone de texte pour le lecteur cible
        txtDrive = New TextBox() With {
            .ReadOnly = True,
            .Width = 260,
            .Height = 32,
            .Font = New Font("Segoe UI", 11),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .ForeColor = Win11Blue,
            .Name = "txtDrive",
            .TextAlign = HorizontalAlignment.Center
        }
        Panel6.Controls.Add(txtDrive)

        ' Hidden until TxtDrive_TextChanged sees a non-blank drive.
        lblLaunch = New Label() With {
            .Text = "Lancer",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .AutoSize = False,
            .Width = 160,
            .Height = 44,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Win11Blue,
            .BackColor = Color.White,
            .Cursor = Cursors.Hand,
            .Visible = False,
            .Name = "lblLaunch"
        }

        lblCancel = New Label() With {
            .Text = "Annuler",
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .AutoSize = False,
            .Width = 170,
            .Height = 44,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Win11Blue,
            .BackColor = Color.White,
            .Cursor = Cursors.Hand,
            .Visible = False,
            .Name = "lblCancel"
        }

        ' Ajouter les contrôles au panel6
        Panel6.Controls.Add(lblLaunch)
        Panel6.Controls.Add(lblCancel)


        ' Ajouter les gestionnaires d'événements pour les labels de sélection
        AddHandler lblChooseDrive.Click, AddressOf LblChooseDrive_Click
        ' Gestionnaires d'événements pour les boutons "Lancer" et "Annuler"
        AddHandler lblLaunch.Click, AddressOf LblLaunch_Click
        ' Cancel has no handler that shows it here; the only visibility change shown is
        ' lblCancel_Click hiding it.
        AddHandler lblCancel.Click, AddressOf lblCancel_Click

        ' Gestionnaires d'événements pour la validation des zones de texte
        AddHandler txtDrive.TextChanged, AddressOf TxtDrive_TextChanged

        ' Gestionnaires d'événements pour le survol des boutons
        AddHandler lblChooseDrive.MouseEnter, AddressOf LblChooseDrive_MouseEnter
        AddHandler lblChooseDrive.MouseLeave, AddressOf LblChooseDrive_MouseLeave
        AddHandler lblChooseDrive.MouseDown, AddressOf LblChooseDrive_MouseDown
        AddHandler lblChooseDrive.MouseUp, AddressOf LblChooseDrive_MouseUp
        AddHandler lblLaunch.MouseEnter, AddressOf LblLaunch_MouseEnter
        AddHandler lblLaunch.MouseLeave, AddressOf LblLaunch_MouseLeave
        AddHandler lblCancel.MouseEnter, AddressOf lblCancel_MouseEnter
        AddHandler lblCancel.MouseLeave, AddressOf lblCancel_MouseLeave
    End Sub

    ''' <summary>
    ''' Same layout idea as panel 5 but with one centred column: the selector sits 100 px above the
    ''' bottom and the text box sits 10 px above it.
    ''' </summary>
    Private Sub PositionPanel6Controls()
        If Panel6 Is Nothing OrElse lblChooseDrive Is Nothing Then Exit Sub

        Dim panelWidth = Panel6.ClientSize.Width
        Dim panelHeight = Panel6.ClientSize.Height

        ' Positionner le label de sélection du lecteur
        lblChooseDrive.Left = (panelWidth - lblChooseDrive.Width) \ 2
        lblChooseDrive.Top = panelHeight - lblChooseDrive.Height - 100

        ' Positionner la zone de texte juste au-dessus
        txtDrive.Left = (panelWidth - txtDrive.Width) \ 2
        txtDrive.Top = lblChooseDrive.Top - txtDrive.Height - 10

        ' Positionner les boutons "Lancer" et "Annuler" à droite
        lblLaunch.Left = panelWidth - lblLaunch.Width - 20
        lblLaunch.Top = panelHeight - lblLaunch.Height - 20
        lblCancel.Left = panelWidth - lblCancel.Width - 20
        lblCancel.Top = panelHeight - lblCancel.Height - 20

        ' Position spinner (centrer horizontalement et placer en haut, ~15% de la hauteur)
        If spinner IsNot Nothing Then
            ' On a 1000 px panel the 400 px spinner starts at 300; at a height of 600 it sits 90
            ' px from the top.
            spinner.Left = (panelWidth - spinner.Width) \ 2
            spinner.Top = CInt(panelHeight * 0.15)
        End If

        ' Position progress bar under spinner
        If progress IsNot Nothing Then
            progress.Left = (panelWidth - progress.Width) \ 2
            progress.Top = If(spinner IsNot Nothing, spinner.Bottom + 15, 100)
        End If

        ' Position percentage label at spinner center
        If lblPercent IsNot Nothing AndAlso spinner IsNot Nothing Then
            ' A 120 px wide percent label on that spinner would start at 300 + 140 = 440.
            lblPercent.Left = spinner.Left + (spinner.Width - lblPercent.Width) \ 2
            lblPercent.Top = spinner.Top + (spinner.Height - lblPercent.Height) \ 2
            lblPercent.BringToFront()
        End If

        ' Position time remaining just under progress bar, centered
        If lblTimeRemaining IsNot Nothing AndAlso progress IsNot Nothing Then
            lblTimeRemaining.Left = (panelWidth - lblTimeRemaining.Width) \ 2
            lblTimeRemaining.Top = progress.Bottom + 10
        End If
    End Sub

    Private Sub Panel6_Resize(sender As Object, e As EventArgs) Handles Panel6.Resize
        PositionPanel6Controls()
    End Sub

    ' Gestionnaires d'événements pour la validation des zones de texte
    Private Sub TxtDrive_TextChanged(sender As Object, e As EventArgs)
        ' Launch depends only on the drive box here; whitespace counts as empty.
        lblLaunch.Visible = Not String.IsNullOrWhiteSpace(txtDrive.Text)
    End Sub

    ' Gestionnaires d'événements pour les labels de sélection
    Private Sub LblChooseDrive_Click(sender As Object, e As EventArgs)
        ' Uses DriveSelectionForm1, a different dialog class from the DriveSelectionForm used by
        ' panel 5.
        Using driveForm = New DriveSelectionForm1()
            If driveForm.ShowDialog(Me) = DialogResult.OK Then
                txtDrive.Text = driveForm.SelectedDrive
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Checks whether the current process token is in the built-in Administrators role; under UAC,
    ''' a process that is not elevated gets False even for an admin account.
    ''' </summary>
    Private Function IsAdministrator() As Boolean
        Dim identity = WindowsIdentity.GetCurrent()
        Dim principal = New WindowsPrincipal(identity)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Confirmation stops the running tool and the progress timer, resets panel 6 to its
    ''' pre-launch layout and re-enables navigation.
    ''' </summary>
    Private Sub lblCancel_Click(sender As Object, e As EventArgs)
        Dim result = MessageBox.Show("Voulez-vous vraiment annuler la création de la clé USB ?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
            forceStopUsb = True
            progressTimer.Stop()
            ' Kill is tried only when a process object exists and has not exited yet.
            If usbToolProcess IsNot Nothing AndAlso Not usbToolProcess.HasExited Then usbToolProcess.Kill()
            spinner.Visible = False
            progress.Visible = False
            lblPercent.Visible = False
            lblCancel.Visible = False
            lblLaunch.Visible = True
            lblChooseDrive.Enabled = True
            EnableNavigationLabels()
            lblTimeRemaining.Text = "Création annulée"
        End If
    End Sub

    Private Sub LblLaunch_MouseEnter(sender As Object, e As EventArgs)
        lblLaunch.BackColor = Color.FromArgb(220, 220, 220)
    End Sub

    Private Sub LblLaunch_MouseLeave(sender As Object, e As EventArgs)
        lblLaunch.BackColor = Color.White
    End Sub

    Private Sub lblCancel_MouseEnter(sender As Object, e As EventArgs)
        lblCancel.BackColor = Color.FromArgb(220, 220, 220)
    End Sub

    Private Sub lblCancel_MouseLeave(sender As Object, e As EventArgs)
        lblCancel.BackColor = Color.White
    End Sub

    ''' <summary>
    ''' Same marshal-and-clamp pattern as SetTargetProgress5, but it drives panel 6's bar and timer.
    ''' </summary>
    Private Sub SetTargetProgress(value As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() SetTargetProgress(value)))
            Return
        End If
        targetPercent = Math.Max(0, Math.Min(100, value))
        If Not progressTimer.Enabled Then
            progressTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' This timer only counts up one point per tick; when the value is at or above the target it
    ''' just stops, so a lower target is never shown.
    ''' </summary>
    Private Sub progressTimer_Tick(sender As Object, e As EventArgs) Handles progressTimer.Tick
        If progress.Value < targetPercent Then
            progress.Value += 1
            lblPercent.Text = progress.Value.ToString() & " %"
            If spinner IsNot Nothing Then
                ' Centres the label again right here, because the AutoSize text gets wider when
                ' the value gains a digit.
                lblPercent.Left = spinner.Left + (spinner.Width - lblPercent.Width) \ 2
                lblPercent.Top = spinner.Top + (spinner.Height - lblPercent.Height) \ 2
                lblPercent.BringToFront()
            End If
        Else
            progressTimer.Stop()
        End If
    End Sub

#End Region

#Region "Common methods"
    ' Runs action on the UI thread
    Private Sub UI(action As Action)
        If InvokeRequired Then
            Invoke(action)
        Else
            action()
        End If
    End Sub

    ' Get directory size in bytes
    Private Function GetDirectorySize(path As String) As Long
        Dim size As Long = 0
        Dim files = Directory.GetFiles(path, "*", SearchOption.AllDirectories)
        For Each file In files
            size += New FileInfo(file).Length
        Next
        Return size
    End Function

    ''' <summary>
    ''' Free space of the drive that holds path. A drive that can't be read, such as one removed
    ''' since it was chosen, is reported to the user and gives -1.
    ''' </summary>
    Private Function GetAvailableFreeSpace(path As String) As Long
        Try
            Return New DriveInfo(path).AvailableFreeSpace
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End Try
    End Function

    ' Convert bytes to gigabytes
    Private Function BytesToGB(bytes As Long) As Double
        ' 1,610,612,736 bytes is 1.5 × 1024³ and returns 1.5.
        Return Math.Round(bytes / 1024 / 1024 / 1024, 2)
    End Function

    ' Génère un nom de fichier unique pour éviter UnauthorizedAccessException
    Private Function GetUniqueFileName(filePath As String) As String
        If Not File.Exists(filePath) Then Return filePath

        Dim directory = Path.GetDirectoryName(filePath)
        Dim fileNameWithoutExt = Path.GetFileNameWithoutExtension(filePath)
        Dim extension = Path.GetExtension(filePath)

        Dim counter = 1
        Dim newPath As String

        ' The loop runs at least once, so numbering always starts at (1) when the original name is
        ' taken.
        Do
            newPath = Path.Combine(directory, $"{fileNameWithoutExt} ({counter}){extension}")
            counter += 1
        Loop While File.Exists(newPath)

        Return newPath
    End Function

    ' Génère un nom de dossier unique
    Private Function GetUniqueDirectoryName(dirPath As String) As String
        If Not Directory.Exists(dirPath) Then Return dirPath

        Dim parent = Path.GetDirectoryName(dirPath)
        Dim dirName = Path.GetFileName(dirPath)

        Dim counter = 1
        Dim newPath As String

        Do
            newPath = Path.Combine(parent, $"{dirName} ({counter})")
            counter += 1
        Loop While Directory.Exists(newPath)

        Return newPath
    End Function

    ''' <summary>
    ''' Kills every running process named robocopy, matched by name only.
    ''' </summary>
    Private Sub KillRobocopyProcesses()
        Try
            Dim processes = Diagnostics.Process.GetProcessesByName("robocopy")
            For Each p In processes
                ' Errors on a single process are swallowed so the others are still handled, and
                ' Finally disposes each Process object either way.
                Try
                    If Not p.HasExited Then
                        p.Kill()
                    End If
                Catch
                Finally
                    p.Dispose() ' Libère les ressources du processus
                End Try
            Next
            ' The pause blocks the calling thread; the two GC calls then run finalizers before
            ' returning.
            Threading.Thread.Sleep(100) ' Attendre la fermeture
            GC.Collect() ' Force la libération des fichiers
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            Debug.WriteLine("Erreur KillRobocopyProcesses: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns off all six navigation labels; EnableNavigationLabels is the exact reverse, and both
    ''' cancel handlers call it.
    ''' </summary>
    Private Sub DisableNavigationLabels()
        Label1.Enabled = False
        Label2.Enabled = False
        Label3.Enabled = False

        Label4.Enabled = False
        Label5.Enabled = False
        Label6.Enabled = False
    End Sub

    Private Sub EnableNavigationLabels()
        Label1.Enabled = True
        Label2.Enabled = True
        Label3.Enabled = True

        Label4.Enabled = True
        Label5.Enabled = True
        Label6.Enabled = True
    End Sub

    ''' <summary>
    ''' TryCast lets these handlers be attached to any control; a sender that is not a Label is
    ''' ignored.
    ''' </summary>
    Private Sub Selector_MouseEnter(sender As Object, e As EventArgs)
        Dim label = TryCast(sender, Label)
        If label IsNot Nothing Then
            label.BackColor = Win11Hover
        End If
    End Sub

    Private Sub Selector_MouseLeave(sender As Object, e As EventArgs)
        Dim label = TryCast(sender, Label)
        If label IsNot Nothing Then
            label.BackColor = Color.White
        End If
    End Sub

    Private Sub LblChooseDrive_MouseEnter(sender As Object, e As EventArgs)
        Dim label = TryCast(sender, Label)
        If label IsNot Nothing Then
            label.BackColor = Win11Hover
        End If
    End Sub

    Private Sub LblChooseDrive_MouseLeave(sender As Object, e As EventArgs)
        Dim label = TryCast(sender, Label)
        If label IsNot Nothing Then
            label.BackColor = Color.White
        End If
    End Sub

    ''' <summary>
    ''' Only the left button shows the pressed colour; MouseUp goes back to the hover colour because
    ''' the pointer is usually still over the label.
    ''' </summary>
    Private Sub LblChooseDrive_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Dim label = TryCast(sender, Label)
        If label IsNot Nothing AndAlso e.Button = MouseButtons.Left Then
            label.BackColor = Win11Pressed
        End If
    End Sub

    Private Sub LblChooseDrive_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Dim label = TryCast(sender, Label)
        If label IsNot Nothing Then
            label.BackColor = Win11Hover
        End If
    End Sub

    ''' <summary>
    ''' Navigation labels are one off from the panel numbers: Label1 shows Panel2, Label2 shows
    ''' Panel3 and Label3 shows Panel4.
    ''' </summary>
    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click
        ShowPanel(Panel2)
        UpdateSelectedLabel(sender)
    End Sub

    Private Sub Label2_Click(sender As Object, e As EventArgs) Handles Label2.Click
        ShowPanel(Panel3)
        UpdateSelectedLabel(sender)
    End Sub

    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click
        ShowPanel(Panel4)
        UpdateSelectedLabel(sender)

        ' Panel 4's progress widgets are hidden each time it is shown; each one is checked for
        ' Nothing because it may not have been created yet.
        If spinner4 IsNot Nothing Then
            spinner4.Visible = False
        End If
        If progress4 IsNot Nothing Then
            progress4.Visible = False
        End If
        If lblPercent4 IsNot Nothing Then
            lblPercent4.Visible = False
        End If
        If lblTimeRemaining4 IsNot Nothing Then
            lblTimeRemaining4.Visible = False
        End If
    End Sub

#End Region

End Class

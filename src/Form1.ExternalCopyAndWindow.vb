' Copies user-selected files and folders to a chosen destination while showing progress, and runs
' the borderless window's own chrome: panel switching, navigation label colors, dragging,
' minimize, maximize and close. LblLaunch3_Click validates the destination and free space, asks
' for confirmation, locks the UI and awaits CopySelectedItemsToDestination3. That method sizes
' every item, then copies each one and pushes progress to the panel-3 controls through UI. Both
' methods share the forceStopCopy3 flag, which ends the copy loops when set and decides whether
' the click handler shows success and restores the controls. isCopying3 is true only while the
' copy is awaited.
Imports System.IO
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Progress widgets without a suffix; Label5_Click hides them whenever Panel6 is shown.
    ''' </summary>
    Private spinner As CircularSpinner
    Private progress As RoundedProgressBar
    Private lblPercent As Label
    Private lblTimeRemaining As Label
    Private lblCancel As Label
    Private lblLaunch As Label
    Private lblChooseDrive As Label
    Private txtDrive As TextBox
    Private forceStopUsb As Boolean
    Private usbToolProcess As Process

    Private lblCancel5 As Label
    Private lblLaunch5 As Label
    Private lblChooseDrive5 As Label
    Private lblChooseDest5 As Label
    Private txtItems5 As TextBox
    Private txtDest5 As TextBox
    Private SelectedItems5 As New List(Of String)

    Private ReadOnly Win11Hover As Color = Color.FromArgb(229, 241, 251)
    Private ReadOnly Win11Pressed As Color = Color.FromArgb(204, 228, 247)
    Public Property RotationStep As Integer

    ''' <summary>
    ''' Checks run in order: destination text, then a non-empty selection, then free space, then the
    ''' Yes/No confirmation. Any failed check returns before any control changes state.
    ''' </summary>
    Private Async Sub LblLaunch3_Click(sender As Object, e As EventArgs)
        Dim targetFolder As String = txtDest3.Text.Trim()

        If String.IsNullOrWhiteSpace(targetFolder) Then
            MessageBox.Show("Aucune destination sélectionnée.")
            Return
        End If

        If SelectedItems3.Count = 0 Then
            MessageBox.Show("Aucun élément à copier.")
            Return
        End If

        ' Vérifier l'espace disponible avant de commencer la copie
        Dim totalSize As Long = 0

        ' An entry that is now neither a file nor a folder, for example one deleted after it was
        ' selected, adds nothing to the total.
        For Each item As String In SelectedItems3
            If File.Exists(item) Then
                totalSize += New FileInfo(item).Length
            ElseIf Directory.Exists(item) Then
                totalSize += GetDirectorySize(item)
            End If
        Next

        Dim availableFreeSpace As Long = GetAvailableFreeSpace(targetFolder)
        ' A negative result from GetAvailableFreeSpace ends the handler without showing a message
        ' here.
        If availableFreeSpace < 0 Then Return

        ' Example: 5 GB selected and 4 GB free makes this test true, so the copy is refused before
        ' anything is written.
        If availableFreeSpace < totalSize Then
            MessageBox.Show("Espace insuffisant sur le lecteur de destination.", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim result = MessageBox.Show("Êtes-vous sûr de vouloir copier les éléments sélectionnés ?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = DialogResult.Yes Then ' Si l'utilisateur confirme la copie

            lblCancel3.Visible = True
            lblLaunch3.Visible = False
            ' Sinon, on initie la copie
            cancellationTokenSource3 = New CancellationTokenSource()
            forceStopCopy3 = False
            isCopying3 = True
            Try
                spinner3.Visible = True
                progress3.Visible = True
                lblPercent3.Visible = True
                lblTimeRemaining3.Visible = True
                lblCancel3.Visible = True
                lblLaunch3.Visible = False
                lblChooseDrive3.Enabled = False
                lblChooseDest3.Enabled = False
                DisableNavigationLabels()
                ' The bar starts at 1 rather than 0, so it is visibly non-empty while the items
                ' are being sized.
                progress3.Value = 1
                lblPercent3.Text = "1 %"
                lblTimeRemaining3.Text = "Préparation de la copie..."
                processStart = DateTime.Now

                ' Effectuer la copie
                Await CopySelectedItemsToDestination3(SelectedItems3, targetFolder, cancellationTokenSource3.Token)

                ' Si la copie s'est terminée normalement
                If Not forceStopCopy3 Then
                    progressTimer3.Stop()
                    progress3.Value = 100
                    lblPercent3.Text = "100 %"
                    spinner3.Visible = False
                    lblTimeRemaining3.Text = "Copie terminée avec succès!"
                    MessageBox.Show("La copie s'est déroulée avec succès.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As OperationCanceledException
                ' La copie a été annulée, ne rien faire
            Catch ex As Exception
                ' Any failure other than cancellation hides the bar and percentage but keeps the
                ' error text visible in lblTimeRemaining3.
                progressTimer3.Stop()
                spinner3.Visible = False
                progress3.Visible = False
                lblPercent3.Visible = False
                lblTimeRemaining3.Text = "Erreur lors de la copie : " & ex.Message
                MessageBox.Show("Erreur lors de la copie : " & ex.Message, "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Remettre isCopying à False quand l'opération est terminée (succès ou annulation)
                isCopying3 = False
                ' After a forced stop, this block leaves the drive and destination buttons
                ' disabled, navigation locked and the cancel label showing.
                If Not forceStopCopy3 Then
                    lblChooseDrive3.Enabled = True
                    lblChooseDest3.Enabled = True
                    EnableNavigationLabels()
                    lblCancel3.Visible = False
                    lblLaunch3.Visible = True
                End If
            End Try
        Else
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' Works in two passes over the same list: it first records each item's size in itemSizes, then
    ''' copies the items in order. A stop requested during either pass ends that pass early.
    ''' </summary>
    Private Async Function CopySelectedItemsToDestination3(items As List(Of String), destinationDrive As String, cancellationToken As CancellationToken) As Task
        forceStopCopy3 = False
        If Not destinationDrive.EndsWith("\") Then destinationDrive &= "\"

        Dim currentItemCount As Integer
        Dim totalSize As Long = 0
        Dim itemSizes As New Dictionary(Of String, Long)

        For Each itemPath As String In items
            If forceStopCopy3 Then
                Exit For
            End If

            If File.Exists(itemPath) Then
                Dim fileSize As Long = New FileInfo(itemPath).Length
                ' If the same path appears twice in the list, Add throws ArgumentException, which
                ' the caller reports through its general Catch.
                itemSizes.Add(itemPath, fileSize)
                totalSize += fileSize
            ElseIf Directory.Exists(itemPath) Then
                Dim dirSize As Long = GetDirectorySize(itemPath)
                itemSizes.Add(itemPath, dirSize)
                totalSize += dirSize
            End If
        Next

        ' Montrer que la copie démarre
        UI(Sub()
               progress3.Value = 1
               lblPercent3.Text = "1 %"
               lblPercent3.Visible = True
               PositionPanel3Controls()
           End Sub)

        Dim copiedSize As Long = 0
        currentItemCount = 0
        Dim totalItems As Integer = items.Count

        ' Second pass: each item is copied and then progress is recomputed from the bytes finished
        ' so far.
        For Each itemPath As String In items
            If forceStopCopy3 Then Exit For

            currentItemCount += 1
            Dim itemName As String = Path.GetFileName(itemPath)

            ' Update progress before each item to provide immediate feedback
            UI(Sub()
                   lblTimeRemaining3.Text = $"({currentItemCount}/{totalItems}) Copie de {itemName}..."
               End Sub)

            ' Calculate a percentage that advances but never completes until all are done
            Dim itemProgress As Integer = CInt((currentItemCount / totalItems) * 95)
            UI(Sub()
                   lblPercent3.Text = $"{itemProgress} %"
                   PositionPanel3Controls()
                   ' This pause runs inside the UI delegate and adds 500 ms per item.
                   Threading.Thread.Sleep(500) ' Small delay for UI update
               End Sub)

            If File.Exists(itemPath) Then
                Dim targetFile = Path.Combine(destinationDrive, itemName)
                targetFile = GetUniqueFileName(targetFile)
                ' File.Copy runs on a thread-pool task, so the UI thread stays free while a large
                ' file is written.
                Await Task.Run(Sub() System.IO.File.Copy(itemPath, targetFile, True))
            ElseIf Directory.Exists(itemPath) Then
                Dim targetFolder = Path.Combine(destinationDrive, itemName)
                targetFolder = GetUniqueDirectoryName(targetFolder)
                ' Folders go through CopyWithRobocopy3 rather than File.Copy; the target name
                ' comes from GetUniqueDirectoryName.
                Await CopyWithRobocopy3(itemPath, targetFolder, True)
            End If

            ' Once item completed, update the copied size
            If itemSizes.ContainsKey(itemPath) Then
                copiedSize += itemSizes(itemPath)
            End If

            ' Calculate percentage based on actual size copied vs total size
            Dim progressPercentage As Integer
            ' Example: with 400 MB in total and a 100 MB first item done, this gives 25. If every
            ' item measured 0 bytes, totalSize is 0 and the item count is used instead, which also
            ' avoids dividing by zero.
            If totalSize > 0 Then
                progressPercentage = CInt((copiedSize / totalSize) * 100)
            Else
                ' Fallback to item count if sizes couldn't be determined
                progressPercentage = CInt((currentItemCount / totalItems) * 100)
            End If

            ' Make sure we don't reach 100% until actually done
            progressPercentage = Math.Min(progressPercentage, 99)

            ' Update progress after each item is complete
            UI(Sub()
                   lblPercent3.Text = $"{progressPercentage} %"
                   progress3.Value = progressPercentage
                   PositionPanel3Controls()
               End Sub)

            ' Small delay between items to allow UI to update
            If Not forceStopCopy3 Then
                ' The short delay is skipped once a stop is flagged, so the loop exits at once.
                Await Task.Delay(50)
            End If
        Next

        ' Si la copie s'est terminée normalement
        If Not forceStopCopy3 Then
            ' Reached only if no stop was flagged. SetTargetProgress3 and a direct Value
            ' assignment both set 100, so the bar does not wait on any animation toward that
            ' target.
            UI(Sub()
                   SetTargetProgress3(100)
                   progress3.Value = 100
                   lblPercent3.Text = "100 %"
                   PositionPanel3Controls()
                   lblTimeRemaining3.Text = "Copie terminée avec succès"

               End Sub)
        End If
    End Function

    ''' <summary>
    ''' Shows Panel5 and hides its suffix-5 progress widgets. Each widget is checked for Nothing
    ''' because these fields can still be unset when the panel is first opened.
    ''' </summary>
    Private Sub Label4_Click(sender As Object, e As EventArgs) Handles Label4.Click
        ShowPanel(Panel5)
        UpdateSelectedLabel(sender)


        If spinner5 IsNot Nothing Then spinner5.Visible = False
        If progress5 IsNot Nothing Then progress5.Visible = False
        If lblPercent5 IsNot Nothing Then lblPercent5.Visible = False
        If lblTimeRemaining5 IsNot Nothing Then lblTimeRemaining5.Visible = False

    End Sub
    ''' <summary>
    ''' Shows Panel6 and hides the unsuffixed progress widgets, with the same Nothing checks.
    ''' </summary>
    Private Sub Label5_Click(sender As Object, e As EventArgs) Handles Label5.Click
        ShowPanel(Panel6)
        UpdateSelectedLabel(sender)

        If spinner IsNot Nothing Then spinner.Visible = False
        If progress IsNot Nothing Then progress.Visible = False
        If lblPercent IsNot Nothing Then lblPercent.Visible = False
        If lblTimeRemaining IsNot Nothing Then lblTimeRemaining.Visible = False
    End Sub

    ''' <summary>
    ''' Hides all five content panels before showing the target. A new content panel must be added
    ''' to this list, or it stays visible beneath the target.
    ''' </summary>
    Private Sub ShowPanel(target As Panel)
        Panel2.Visible = False
        Panel3.Visible = False
        Panel4.Visible = False
        Panel5.Visible = False
        Panel6.Visible = False

        target.Visible = True
        target.BringToFront()
    End Sub

    ''' <summary>
    ''' Returns the previous selection to the base blue and marks the clicked label dark blue. The
    ''' hover handlers skip the selected label, so moving the mouse off it does not clear the mark.
    ''' </summary>
    Private Sub UpdateSelectedLabel(sender As Object)
        Dim current As Label = DirectCast(sender, Label)

        If selectedLabel IsNot Nothing Then
            selectedLabel.BackColor = Color.FromArgb(1, 119, 215)
        End If

        selectedLabel = current
        selectedLabel.BackColor = Color.FromArgb(0, 0, 192)
    End Sub

    Private Sub Label_MouseEnter(sender As Object, e As EventArgs) Handles Label1.MouseEnter,
                                                                           Label2.MouseEnter,
                                                                           Label3.MouseEnter,
                                                                           Label4.MouseEnter,
                                                                           Label5.MouseEnter,
                                                                           Label6.MouseEnter
        Dim current As Label = DirectCast(sender, Label)
        ' The selected label already uses the hover color, and it must not be changed here.
        If current IsNot selectedLabel Then
            current.BackColor = Color.FromArgb(0, 0, 192)
        End If
    End Sub

    Private Sub Label_MouseLeave(sender As Object, e As EventArgs) Handles Label1.MouseLeave,
                                                                           Label2.MouseLeave,
                                                                           Label3.MouseLeave,
                                                                           Label4.MouseLeave,
                                                                           Label5.MouseLeave,
                                                                           Label6.MouseLeave
        Dim current As Label = DirectCast(sender, Label)
        If current IsNot selectedLabel Then
            current.BackColor = Color.FromArgb(1, 119, 215)
        End If
    End Sub

    ''' <summary>
    ''' WM_NCLBUTTONDOWN is the Windows message for a left-button press in the non-client area. Sent
    ''' with hit-test value 2 (HTCAPTION), it makes Windows move the window as if its title bar were
    ''' dragged.
    ''' </summary>
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1

    Private Sub tblBarre_MouseDown(sender As Object, e As MouseEventArgs) Handles tblBarre.MouseDown
        If e.Button = MouseButtons.Left Then
            ' Mouse capture must be released from the custom bar first, so that the system can
            ' take over the drag.
            ReleaseCapture()
            SendMessage(Me.Handle, WM_NCLBUTTONDOWN, 2, 0)
        End If
    End Sub

    ''' <summary>
    ''' Robocopy processes are stopped before exit, because separate processes keep running after
    ''' Application.Exit ends this application.
    ''' </summary>
    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        ' Arrêter tous les processus robocopy en cours avant de quitter
        KillRobocopyProcesses()
        Application.Exit()
    End Sub

    Private Sub lblClose_MouseEnter(sender As Object, e As EventArgs) Handles lblClose.MouseEnter
        lblClose.BackColor = Color.Red
    End Sub

    Private Sub lblClose_MouseLeave(sender As Object, e As EventArgs) Handles lblClose.MouseLeave
        lblClose.BackColor = Color.Transparent
    End Sub

    Private Sub lblMinimize_Click(sender As Object, e As EventArgs) Handles lblMinimize.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub lblMinimize_MouseEnter(sender As Object, e As EventArgs) Handles lblMinimize.MouseEnter
        lblMinimize.BackColor = Color.FromArgb(80, 80, 120)
    End Sub

    Private Sub lblMinimize_MouseLeave(sender As Object, e As EventArgs) Handles lblMinimize.MouseLeave
        lblMinimize.BackColor = Color.Transparent
    End Sub

    Private Sub lblMaximize_Click(sender As Object, e As EventArgs) Handles lblMaximize.Click
        If Me.WindowState = FormWindowState.Normal Then
            Me.WindowState = FormWindowState.Maximized
        Else
            Me.WindowState = FormWindowState.Normal
        End If
    End Sub

    Private Sub lblMaximize_MouseEnter(sender As Object, e As EventArgs) Handles lblMaximize.MouseEnter
        lblMaximize.BackColor = Color.FromArgb(80, 80, 120)
    End Sub

    Private Sub lblMaximize_MouseLeave(sender As Object, e As EventArgs) Handles lblMaximize.MouseLeave
        lblMaximize.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Integer division centers PictureBox3 inside Panel2. Example: a 400-wide client area and a
    ''' 100-wide image give Left = 150.
    ''' </summary>
    Private Sub CenterPictureBox()
        ' S'assure que les contrôles existent avant d'exécuter le code
        If PictureBox3 IsNot Nothing AndAlso Panel2 IsNot Nothing Then
            PictureBox3.Left = (Panel2.ClientSize.Width - PictureBox3.Width) \ 2
            PictureBox3.Top = (Panel2.ClientSize.Height - PictureBox3.Height) \ 2
        End If
    End Sub

    ''' <summary>
    ''' Re-centers on every resize, so the image stays centered when the window is maximized or
    ''' restored.
    ''' </summary>
    Private Sub Panel2_Resize(sender As Object, e As EventArgs) Handles Panel2.Resize
        CenterPictureBox()
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint

    End Sub

    Private Sub Panel2_Paint(sender As Object, e As PaintEventArgs) Handles Panel2.Paint

    End Sub

    Private Sub Panel3_Paint(sender As Object, e As PaintEventArgs) Handles Panel3.Paint

    End Sub

    Private Sub Panel6_Paint(sender As Object, e As PaintEventArgs) Handles Panel6.Paint

    End Sub
End Class

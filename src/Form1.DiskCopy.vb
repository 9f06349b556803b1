Imports System.IO
Imports System.Threading

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Runs robocopy.exe for one folder or one file and polls it until it exits or forceStopCopy3
    ''' is set. A stop that is already set means robocopy is never started.
    ''' </summary>
    Private Async Function CopyWithRobocopy3(source As String, destination As String, isDirectory As Boolean) As Task
        If forceStopCopy3 Then
            Return
        End If

        ' Configuration Robocopy
        Dim startInfo As New ProcessStartInfo("robocopy.exe")

        ' /E copies all subfolders including empty ones and /MT:32 uses 32 copy threads. /R:0 /W:0
        ' make a failed file fail at once with no retry or wait, and /NP keeps per-file
        ' percentages out of the output.
        If isDirectory Then
            ' Copie de dossier entier
            startInfo.Arguments = $"""{source}"" ""{destination}"" /E /MT:32 /R:0 /W:0 /NP"
        Else
            ' Copie d'un fichier spécifique
            Dim sourceDir As String = Path.GetDirectoryName(source)
            Dim fileName As String = Path.GetFileName(source)
            ' GetDirectoryName returns null for a root path, and the check below then skips folder
            ' creation.
            Dim destDir As String = Path.GetDirectoryName(destination)
            ' Assurez-vous que le répertoire de destination existe
            If Not String.IsNullOrEmpty(destDir) AndAlso Not Directory.Exists(destDir) Then
                Directory.CreateDirectory(destDir)
            End If
            ' In file mode robocopy takes a source folder, a target folder and a file name filter.
            ' The file therefore keeps its source name, and only the folder part of destination is
            ' used.
            startInfo.Arguments = $"""{sourceDir}"" ""{destDir}"" ""{fileName}"" /MT:32 /R:0 /W:0 /NP"
        End If

        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        startInfo.WindowStyle = ProcessWindowStyle.Hidden

        Dim robocopyProcess As Process = Nothing

        Try
            robocopyProcess = Process.Start(startInfo)

            ' Mettre à jour l'UI pour montrer la progression
            UI(Sub() lblTimeRemaining3.Text = "Copie en cours...")

            ' Surveiller le process robocopy
            Do
                ' The first stop check runs only after one delay. A stop exits through Exit Do
                ' before HasExited is read again.
                Await Task.Delay(100)

                If forceStopCopy3 Then
                    If robocopyProcess IsNot Nothing AndAlso Not robocopyProcess.HasExited Then
                        ' Kill ends only the robocopy process, and files already written stay at
                        ' the destination.
                        robocopyProcess.Kill()
                    End If
                    Exit Do
                End If
            Loop While Not robocopyProcess.HasExited

            ' robocopy's exit code is a bit mask: 8 and above means that something was not copied.
            If Not forceStopCopy3 AndAlso robocopyProcess.ExitCode >= 8 Then
                Throw New Exception($"robocopy a échoué (code {robocopyProcess.ExitCode}).")
            End If

        Catch ex As Exception
            Debug.WriteLine($"Erreur Robocopy: {ex.Message}")
            ' Logged and then rethrown so that the caller's Catch shows the message to the user.
            Throw
        Finally
            If robocopyProcess IsNot Nothing Then
                ' Disposed on every path, including after Kill or a failed start.
                robocopyProcess.Dispose()
            End If
        End Try
    End Function

    Private Async Sub LblLaunch4_Click(sender As Object, e As EventArgs)
        Dim destinationDrive As String = txtDest4.Text.Trim()

        If String.IsNullOrWhiteSpace(destinationDrive) Then
            MessageBox.Show("Aucune destination sélectionnée.")
            Return
        End If

        If SelectedItems4.Count = 0 Then
            MessageBox.Show("Aucun élément à copier.")
            Return
        End If

        ' This is a pre-check only, because sizes are summed again during the copy. Paths that are
        ' neither file nor folder count as zero.
        Dim totalSize As Long = 0
        For Each item In SelectedItems4
            If File.Exists(item) Then
                totalSize += New FileInfo(item).Length
            ElseIf Directory.Exists(item) Then
                totalSize += GetDirectorySize(item)
            End If
        Next

        Dim availableSpace As Long = GetAvailableFreeSpace(destinationDrive)
        If availableSpace < 0 Then Return

        ' Compares the raw sum of source bytes with free space, and an exact match passes.
        If availableSpace < totalSize Then
            MessageBox.Show("Espace insuffisant sur le lecteur de destination.", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        If MessageBox.Show("Êtes-vous sûr de vouloir copier les éléments sélectionnés ?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        ' Configuration des contrôles UI pour la copie
        lblCancel4.Visible = True
        lblLaunch4.Visible = False
        ' The flags are set before the Try so that the Finally always clears isCopying4.
        cancellationTokenSource4 = New CancellationTokenSource()
        forceStopCopy4 = False
        isCopying4 = True

        Try
            ' Afficher à nouveau toutes les informations de progression
            spinner4.Visible = True
            progress4.Visible = True
            lblPercent4.Visible = True
            lblTimeRemaining4.Visible = True
            lblCancel4.Visible = True
            lblLaunch4.Visible = False

            ' Désactiver les contrôles
            lblChooseDrive4.Enabled = False
            lblChooseDest4.Enabled = False
            DisableNavigationLabels()

            ' Réinitialiser et forcer une mise à jour visible
            progress4.Value = 1
            lblPercent4.Text = "1 %"
            lblTimeRemaining4.Text = "Préparation de la copie..."

            ' Démarrer le suivi du temps
            processStart = DateTime.Now

            ' When forceStopCopy4 is set, the run returns before the success message, and the
            ' Finally leaves the controls disabled.
            Await CopySelectedItemsToDestination4(SelectedItems4, destinationDrive, cancellationTokenSource4.Token)

            ' Si la copie s'est terminée normalement (pas annulée)
            If forceStopCopy4 Then
                ' La copie a été annulée, ne pas afficher le message de succès
                Return
            End If

            ' Arrêter le timer
            progressTimer4.Stop()

            ' Mise à jour finale
            progress4.Value = 100
            lblPercent4.Text = "100 %"
            spinner4.Visible = False
            lblTimeRemaining4.Text = "Copie terminée avec succès!"

            MessageBox.Show("La copie s'est déroulée avec succès.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As OperationCanceledException
            ' Ignorer - déjà géré par la fonction d'annulation
            Return
        Catch ex As Exception
            ' Arrêter le timer en cas d'erreur
            progressTimer4.Stop()

            ' Masquer toutes les informations de progression en cas d'erreur
            spinner4.Visible = False
            progress4.Visible = False
            lblPercent4.Visible = False
            lblTimeRemaining4.Text = "Erreur lors de la copie : " & ex.Message
            MessageBox.Show("Erreur lors de la copie : " & ex.Message, "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Cleared on every exit path, whether success, error or cancel.
            isCopying4 = False

            ' Réinitialiser les contrôles UI, sauf si la copie a été forcée à s'arrêter
            If Not forceStopCopy4 Then
                lblChooseDrive4.Enabled = True
                lblChooseDest4.Enabled = True
                EnableNavigationLabels()
                lblCancel4.Visible = False
                lblLaunch4.Visible = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Copies each selected item in order, files in chunks on a worker thread and folders with
    ''' robocopy, and drives the progress bar. It returns early without showing 100 % once
    ''' forceStopCopy4 is set.
    ''' </summary>
    Private Async Function CopySelectedItemsToDestination4(items As List(Of String), destinationDrive As String, cancellationToken As CancellationToken) As Task
        ' Réinitialiser l'état d'annulation
        forceStopCopy4 = False

        ' S'assurer que la destination se termine par un séparateur de chemin
        If Not destinationDrive.EndsWith("\") Then
            ' Without the separator, a bare drive such as "E:" combined with "photos" gives
            ' "E:photos", which is relative to that drive's current folder. With it the result is
            ' "E:\photos".
            destinationDrive &= "\"
        End If

        ' Calculer la taille totale à copier et créer la liste de tous les fichiers
        Dim totalSize As Long = 0
        Dim itemSizes As New Dictionary(Of String, Long)

        For Each item In items
            If forceStopCopy4 Then Return

            If File.Exists(item) Then
                Dim fileSize As Long = New FileInfo(item).Length
                ' Dictionary.Add throws if the same path appears twice in items.
                itemSizes.Add(item, fileSize)
                totalSize += fileSize
            ElseIf Directory.Exists(item) Then
                Dim dirSize As Long = GetDirectorySize(item)
                itemSizes.Add(item, dirSize)
                totalSize += dirSize
            End If
        Next

        ' Initialiser la barre de progression à 1% pour montrer que quelque chose se passe
        UI(Sub()
               progress4.Value = 1
               lblPercent4.Text = "1 %"
               lblPercent4.Visible = True
               PositionPanel4Controls()
           End Sub)

        ' Variables pour suivre la progression
        Dim totalBytesCopied As Long = 0
        Dim currentItemCount As Integer = 0
        Dim totalItems As Integer = items.Count

        ' Copier chaque fichier ou dossier
        For Each item In items

            ' Vérifier d'abord si l'annulation a été demandée
            If forceStopCopy4 Then
                Return
            End If

            currentItemCount += 1
            Dim itemName As String = Path.GetFileName(item)

            ' VB "/" divides as Double, so item 2 of 4 gives 47.5, which CInt rounds to 48
            ' (banker's rounding). The last item gives 95.
            Dim itemProgress As Integer = CInt(currentItemCount / totalItems * 95)
            UI(Sub()
                   ' Pas besoin de vérifier l'annulation ici - on continue sans sortir
                   progress4.Value = itemProgress
               End Sub)

            If File.Exists(item) Then
                Dim destPath As String = Path.Combine(destinationDrive, itemName)
                destPath = GetUniqueFileName(destPath)
                ' Task.Run keeps the chunked copy off the UI thread.
                Await Task.Run(Sub() CopyFileInChunks4(item, destPath, cancellationTokenSource4.Token))

            ElseIf Directory.Exists(item) Then
                ' Pour les dossiers, utiliser toujours Robocopy
                Dim destPath As String = Path.Combine(destinationDrive, itemName)
                destPath = GetUniqueDirectoryName(destPath)
                Await CopyWithRobocopy4(item, destPath, True)
            End If

            ' Mettre à jour le compteur total
            If itemSizes.ContainsKey(item) Then
                ' Items that were neither file nor folder are absent from the dictionary and add
                ' no bytes.
                totalBytesCopied += itemSizes(item)
            End If

            ' Mise à jour basée sur la taille réelle
            Dim progressPercentage As Integer
            ' With a zero total, 0/0 would give NaN and CInt of NaN throws, so the item count is
            ' used instead.
            If totalSize > 0 Then
                ' Byte-based, so 3 GB copied of 4 GB gives 75.
                progressPercentage = CInt((totalBytesCopied / totalSize) * 100)
            Else
                ' Fallback au cas où TotalSize est 0 (ne devrait pas arriver, mais par sécurité)
                progressPercentage = CInt((currentItemCount / totalItems) * 100)
            End If

            ' 100 % is shown only after the loop finishes without being stopped.
            progressPercentage = Math.Min(progressPercentage, 99)

            UI(Sub()
                   ' Pas besoin de vérifier l'annulation ici - on continue sans sortir
                   SetTargetProgress4(progressPercentage)
               End Sub)

            ' Vérifier si l'annulation a été demandée
            If forceStopCopy4 Then
                Return
            End If

            ' Petite pause pour que l'interface soit fluide
            Await Task.Delay(50)
        Next

        ' Vérifier si l'opération a été annulée avant de montrer 100%
        If Not forceStopCopy4 Then
            UI(Sub()
                   SetTargetProgress4(100)
                   progress4.Value = 100
                   lblPercent4.Text = "100 %"
                   PositionPanel4Controls()
                   lblTimeRemaining4.Text = "Copie terminée avec succès"
               End Sub)
        End If

    End Function

    ''' <summary>
    ''' Copies one file through a 1 MB buffer, creating or overwriting the destination like
    ''' File.Copy(…, True). The token is checked before each chunk is written, so a cancel ends in
    ''' OperationCanceledException and leaves a partly written destination.
    ''' </summary>
    Private Sub CopyFileInChunks4(source As String, destination As String, cancellationToken As CancellationToken)
        Dim buffer(1024 * 1024 - 1) As Byte
        Using input As New FileStream(source, FileMode.Open, FileAccess.Read),
              output As New FileStream(destination, FileMode.Create, FileAccess.Write)
            Dim bytesRead As Integer = input.Read(buffer, 0, buffer.Length)
            While bytesRead > 0
                cancellationToken.ThrowIfCancellationRequested()
                output.Write(buffer, 0, bytesRead)
                bytesRead = input.Read(buffer, 0, buffer.Length)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Same as CopyWithRobocopy3, but watches forceStopCopy4.
    ''' </summary>
    Private Async Function CopyWithRobocopy4(source As String, destination As String, isDirectory As Boolean) As Task
        If forceStopCopy4 Then
            Return
        End If

        ' Configuration Robocopy
        Dim startInfo As New ProcessStartInfo("robocopy.exe")

        If isDirectory Then
            ' Copie de dossier entier
            startInfo.Arguments = $"""{source}"" ""{destination}"" /E /MT:32 /R:0 /W:0 /NP"
        Else
            ' Copie d'un fichier spécifique
            Dim sourceDir As String = Path.GetDirectoryName(source)
            Dim fileName As String = Path.GetFileName(source)
            Dim destDir As String = Path.GetDirectoryName(destination)
            ' Assurez-vous que le répertoire de destination existe
            If Not String.IsNullOrEmpty(destDir) AndAlso Not Directory.Exists(destDir) Then
                Directory.CreateDirectory(destDir)
            End If
            ' In file mode robocopy takes a source folder, a target folder and a file name filter.
            ' The file therefore keeps its source name, and only the folder part of destination is
            ' used.
            startInfo.Arguments = $"""{sourceDir}"" ""{destDir}"" ""{fileName}"" /MT:32 /R:0 /W:0 /NP"
        End If

        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        startInfo.WindowStyle = ProcessWindowStyle.Hidden

        Dim robocopyProcess As Process = Nothing

        Try
            robocopyProcess = Process.Start(startInfo)

            ' Mettre à jour l'UI pour montrer la progression
            UI(Sub() lblTimeRemaining4.Text = "Copie en cours...")

            ' Surveiller le process robocopy
            Do
                Await Task.Delay(100)

                If forceStopCopy4 Then
                    If robocopyProcess IsNot Nothing AndAlso Not robocopyProcess.HasExited Then
                        robocopyProcess.Kill()
                    End If
                    Exit Do
                End If
            Loop While Not robocopyProcess.HasExited

            If Not forceStopCopy4 AndAlso robocopyProcess.ExitCode >= 8 Then
                Throw New Exception($"robocopy a échoué (code {robocopyProcess.ExitCode}).")
            End If

        Catch ex As Exception
            Debug.WriteLine($"Erreur Robocopy: {ex.Message}")
            Throw
        Finally
            If robocopyProcess IsNot Nothing Then
                robocopyProcess.Dispose()
            End If
        End Try
    End Function

End Class

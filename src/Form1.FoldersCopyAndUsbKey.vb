Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits Form

    ' user32 : déplacement de la fenêtre sans bordure par sa barre de titre (Windows uniquement)
    <DllImport("user32.dll")>
    Private Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As Integer, lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' Destination, selection and free space are all checked before any UI state changes, so the
    ''' early exits leave the form as it was.
    ''' </summary>
    Private Async Sub LblLaunch5_Click(sender As Object, e As EventArgs)
        ' Vérifier si un lecteur de destination est sélectionné
        Dim destinationDrive As String = txtDest5.Text.Trim()
        If String.IsNullOrWhiteSpace(destinationDrive) Then
            MessageBox.Show("Aucune destination sélectionnée.")
            Exit Sub
        End If

        ' Vérifier si des éléments sont sélectionnés
        If SelectedItems5.Count = 0 Then
            MessageBox.Show("Aucun élément à copier.")
            Exit Sub
        End If

        ' Vérifier l'espace disponible sur le lecteur de destination
        Dim totalSizeToCopy As Long = 0
        For Each item In SelectedItems5
            If File.Exists(item) Then
                totalSizeToCopy += New FileInfo(item).Length
            ElseIf Directory.Exists(item) Then
                totalSizeToCopy += GetDirectorySize(item)
            End If
        Next

        Dim availableSpace As Long = GetAvailableFreeSpace(destinationDrive)
        If availableSpace < 0 Then Exit Sub

        ' Equal sizes pass, so 10 GB to copy onto 10 GB free is accepted. Items that are neither a
        ' file nor a folder add nothing to the total.
        If availableSpace < totalSizeToCopy Then
            MessageBox.Show("Espace insuffisant sur le lecteur de destination.", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Confirmer la copie
        If MessageBox.Show("Êtes-vous sûr de vouloir copier les éléments sélectionnés ?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' Afficher le bouton d'annulation
            lblCancel5.Visible = True

            ' Masquer le bouton de lancement
            lblLaunch5.Visible = False

            ' Initialiser le token d'annulation
            cancellationTokenSource5 = New CancellationTokenSource()
            ' This must be cleared before the copy starts. A value left from an earlier stopped
            ' run would make both copy loops return at their first check.
            forceStopCopy5 = False
            isCopying5 = True

            Try
                ' Afficher les éléments graphiques de progression
                spinner5.Visible = True
                progress5.Visible = True
                lblPercent5.Visible = True
                lblTimeRemaining5.Visible = True
                lblCancel5.Visible = True
                lblLaunch5.Visible = False

                ' Désactiver les contrôles pendant la copie
                lblChooseDrive5.Enabled = False
                lblChooseDest5.Enabled = False

                ' Désactiver les labels de navigation
                DisableNavigationLabels()

                ' Démarrer la copie avec affichage de la progression
                progress5.Value = 1
                lblPercent5.Text = "1 %"
                lblTimeRemaining5.Text = "Préparation de la copie..."

                ' Enregistrer l'heure de début pour calculer le temps restant
                processStart = DateTime.Now

                ' Effectuer la copie des éléments sélectionnés
                Await CopySelectedItemsToDestination5(SelectedItems5, destinationDrive, cancellationTokenSource5.Token)

                ' When forceStopCopy5 is set, the copy method returns without throwing. This flag,
                ' not an exception, is what suppresses the success message.
                If Not forceStopCopy5 Then
                    ' Mettre à jour l'interface après la copie
                    progressTimer5.Stop()
                    progress5.Value = 100
                    lblPercent5.Text = "100 %"
                    spinner5.Visible = False
                    lblTimeRemaining5.Text = "Copie terminée avec succès!"
                    MessageBox.Show("La copie s'est déroulée avec succès.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As OperationCanceledException
                ' Copie annulée par l'utilisateur
            Catch ex As Exception
                progressTimer5.Stop()
                spinner5.Visible = False
                progress5.Visible = False
                lblPercent5.Visible = False
                lblTimeRemaining5.Text = "Erreur lors de la copie : " & ex.Message
                MessageBox.Show("Erreur lors de la copie : " & ex.Message, "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Réactiver les contrôles après la copie ou en cas d'annulation
                isCopying5 = False
                ' After a forced stop the controls stay disabled and the cancel button stays
                ' visible. Only isCopying5 is reset on every exit.
                If Not forceStopCopy5 Then
                    lblChooseDrive5.Enabled = True
                    lblChooseDest5.Enabled = True

                    ' Réactiver les labels de navigation
                    EnableNavigationLabels()

                    ' Masquer le bouton d'annulation et afficher le bouton de lancement
                    lblCancel5.Visible = False
                    lblLaunch5.Visible = True
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This sizes every item again, then copies each one to the root of destinationDrive after
    ''' GetUniqueFileName or GetUniqueDirectoryName. Files go through File.Copy and folders through
    ''' robocopy. Whenever forceStopCopy5 is set, it returns quietly without throwing.
    ''' </summary>
    Private Async Function CopySelectedItemsToDestination5(items As List(Of String), destinationDrive As String, cancellationToken As CancellationToken) As Task
        forceStopCopy5 = False

        ' S'assurer que le dossier de destination termine par \
        If Not destinationDrive.EndsWith("\") Then
            ' Without the trailing backslash, a bare "E:" would make Path.Combine produce
            ' "E:name", a path relative to the current folder of drive E, instead of "E:\name".
            destinationDrive &= "\"
        End If

        ' Calculer la taille totale à copier pour afficher la progression
        Dim totalSizeToCopy As Long = 0
        Dim sizeDict As New Dictionary(Of String, Long)

        For Each item In items
            ' A stop during the size pass returns before the progress display is reset.
            If forceStopCopy5 Then
                Exit Function ' Arrêter immédiatement sans message additionnel
            End If

            If File.Exists(item) Then
                Dim size As Long = New FileInfo(item).Length
                ' A path listed twice in items makes Add throw ArgumentException before anything
                ' is copied, and the caller then reports it as a copy error.
                sizeDict.Add(item, size)
                totalSizeToCopy += size
            ElseIf Directory.Exists(item) Then
                Dim size As Long = GetDirectorySize(item)
                sizeDict.Add(item, size)
                totalSizeToCopy += size
            End If
        Next

        ' S'assurer que l'état de départ est clair, avec juste le bouton d'annulation visible
        UI(Sub()
               ' Réinitialiser la progression à 1% pour montrer que la copie a commencé
               progress5.Value = 1
               lblPercent5.Text = "1 %"
               lblPercent5.Visible = True

               ' Positionner le spinner après avoir changé le texte
               PositionPanel5Controls()
           End Sub)

        ' Variables pour le suivi de la progression précise
        Dim bytesCopied As Long = 0
        Dim currentItemCount As Integer = 0
        Dim totalItems As Integer = items.Count

        For Each item In items
            If forceStopCopy5 Then
                Exit Function
            End If

            currentItemCount += 1
            Dim itemName As String = Path.GetFileName(item)

            ' Mettre à jour le statut
            UI(Sub() lblTimeRemaining5.Text = "Copie de : " & itemName)

            ' Progression cible selon le nombre d'éléments traités
            Dim targetProgress As Integer = CInt(currentItemCount / totalItems * 95)
            ' Progress by item count is scaled to 95 so the final step to 100 stays separate. With
            ' 3 items the targets are 32, 63 and 95, because CInt rounds to the nearest integer.
            UI(Sub() SetTargetProgress5(targetProgress))

            ' Existence is checked again at copy time. An item that disappeared after the size
            ' pass is skipped but still advances currentItemCount.
            If File.Exists(item) Then
                ' Copier un fichier individuel
                Dim destFile As String = Path.Combine(destinationDrive, itemName)

                ' Vérifier si un fichier avec le même nom existe déjà
                destFile = GetUniqueFileName(destFile)

                ' Copier le fichier
                Await Task.Run(Sub()
                                   ' File.Copy cannot be interrupted, so a stop request during a
                                   ' large file only takes effect after the file finishes.
                                   File.Copy(item, destFile, True)
                               End Sub)
            ElseIf Directory.Exists(item) Then
                ' Copier un dossier entier
                Dim destDir As String = Path.Combine(destinationDrive, itemName)

                ' Vérifier si un dossier avec le même nom existe déjà
                destDir = GetUniqueDirectoryName(destDir)

                ' Utiliser une implémentation personnalisée avec robocopy pour mieux contrôler
                ' et améliorer la performance de la copie
                Await CopyWithRobocopy5(item, destDir, True)
            End If

            ' Après chaque élément complété, assurer que la progression est correctement représentée
            If sizeDict.ContainsKey(item) Then
                ' Only items sized in the first pass add to bytesCopied.
                bytesCopied += sizeDict(item)
            End If

            ' Calculer le pourcentage bien que le timer le fasse
            ' Ce calcul sert d'indicateur secondaire en cas de problème avec le timer
            Dim progressPercentage As Integer
            ' When every item is empty or missing the total is 0, so the percentage falls back to
            ' the item count and avoids dividing by zero.
            If totalSizeToCopy > 0 Then
                ' Dividing two Long values with / gives a Double, so nothing is truncated: 2 GB
                ' copied of 8 GB gives 25.
                progressPercentage = CInt(bytesCopied / totalSizeToCopy * 100)
            Else
                ' Fallback sur calcul par nombre d'éléments
                progressPercentage = CInt(currentItemCount / totalItems * 100)
            End If

            ' S'assurer que la progression ne dépasse pas 99% (réservée pour la finalisation)
            progressPercentage = Math.Min(progressPercentage, 99)

            ' Positionner le spinner après avoir changé le texte
            UI(Sub()
                   lblPercent5.Text = progressPercentage & " %"
                   PositionPanel5Controls()
               End Sub)

            ' Stop requests are honoured between items. Each item also takes at least the 50 ms
            ' delay below.
            If forceStopCopy5 Then Exit Function

            ' Délai pour montrer la progression plus clairement
            Await Task.Delay(50)
        Next

        ' Mise à jour finale
        If Not forceStopCopy5 Then
            UI(Sub()
                   SetTargetProgress5(100)
                   progress5.Value = 100
                   lblPercent5.Text = "100 %"
                   PositionPanel5Controls() ' Repositionner seulement le spinner après avoir modifié le texte
                   lblTimeRemaining5.Text = "Copie terminée avec succès"
               End Sub)
        End If
    End Function

    ' Implémentation personnalisée de la copie avec robocopy (meilleure performance)
    Private Async Function CopyWithRobocopy5(source As String, destination As String, isDirectory As Boolean) As Task
        ' forceStopCopy5 is polled every 100 ms while robocopy runs, so each call takes at least
        ' 100 ms.
        If forceStopCopy5 Then Exit Function

        Dim startInfo As New ProcessStartInfo("robocopy.exe")

        If isDirectory Then
            ' Each path is quoted, so paths containing spaces reach robocopy as single arguments.
            ' /R:0 and /W:0 turn off retries and waiting, so a locked file is skipped at once
            ' instead of stalling the polling loop. /NP keeps per-file percentages out of the
            ' output.
            startInfo.Arguments = $"""{source}"" ""{destination}"" /E /MT:32 /R:0 /W:0 /NP"
        Else
            ' For a single file, robocopy gets the source folder, the destination folder and the
            ' source file name. The copy therefore keeps the source name, and the file name part
            ' of destination is not used.
            Dim sourceFolder As String = Path.GetDirectoryName(source)
            Dim fileName As String = Path.GetFileName(source)
            Dim destFolder As String = Path.GetDirectoryName(destination)

            ' Assurons qu'un répertoire de destination existe
            If Not String.IsNullOrEmpty(destFolder) AndAlso Not Directory.Exists(destFolder) Then
                Directory.CreateDirectory(destFolder)
            End If

            startInfo.Arguments = $"""{sourceFolder}"" ""{destFolder}"" ""{fileName}"" /MT:32 /R:0 /W:0 /NP"
        End If

        startInfo.UseShellExecute = False
        ' CreateNoWindow only takes effect because UseShellExecute is False.
        startInfo.CreateNoWindow = True
        startInfo.WindowStyle = ProcessWindowStyle.Hidden

        Dim robocopyProcess As Process = Nothing

        Try
            robocopyProcess = Process.Start(startInfo)

            ' Pendant l'exécution de Robocopy, mettons à jour la progression
            UI(Sub()
                   lblTimeRemaining5.Text = "Copie en cours..."
               End Sub)

            ' Attendre la fin du processus en vérifiant régulièrement si l'annulation est demandée
            Do
                ' Attendre avec une courte pause pour ne pas surcharger le CPU
                Await Task.Delay(100)

                ' Vérifier si l'utilisateur a demandé l'arrêt de la copie
                If forceStopCopy5 Then
                    ' Arrêter immédiatement le processus Robocopy
                    If robocopyProcess IsNot Nothing AndAlso Not robocopyProcess.HasExited Then
                        ' Killing robocopy can leave a partly copied folder at the destination,
                        ' and the function then returns without an exception.
                        robocopyProcess.Kill()
                    End If
                    Exit Function
                End If
            Loop Until robocopyProcess.HasExited

            ' robocopy's exit code is a bit mask: 8 and above means that something was not copied.
            If robocopyProcess.ExitCode >= 8 Then
                Throw New Exception($"robocopy a échoué (code {robocopyProcess.ExitCode}).")
            End If

        Catch ex As Exception
            ' Throw without an argument rethrows with the original stack trace.
            Debug.WriteLine($"Erreur Robocopy: {ex.Message}")
            Throw
        Finally
            ' S'assurer que le processus est bien libéré
            If robocopyProcess IsNot Nothing Then
                ' This runs on every exit, including the kill path and a failed start.
                robocopyProcess.Dispose()
            End If
        End Try
    End Function

    Private Async Sub LblLaunch_Click(sender As Object, e As EventArgs)
        ' Vérification de l'espace disque disponible avant création USB
        Dim winPePath As String = Path.Combine(Application.StartupPath, "WinPE")

        ' When the WinPE folder is missing, the space check is skipped and the flow goes straight
        ' to the format warning.
        If Not Directory.Exists(winPePath) Then
            ' Si le dossier WinPE n'existe pas, on informe l'utilisateur
            MessageBox.Show("Le dossier WinPE n'existe pas encore." & vbCrLf &
                    "La génération va être lancée.", "Information",
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' Vérifier l'espace disponible sur la clé USB
            Dim folderSize As Long = GetDirectorySize(winPePath)
            Dim freeSpace As Long = GetAvailableFreeSpace(txtDrive.Text)
            If freeSpace < 0 Then Exit Sub

            ' Conversion en Go pour une meilleure lisibilité
            Dim folderSizeGB As Double = BytesToGB(folderSize)
            Dim freeSpaceGB As Double = BytesToGB(freeSpace)

            Dim spaceInfo As String = "📦 Taille à copier : " & folderSizeGB & " Go" & vbCrLf &
                                      "💾 Espace disponible sur la clé : " & freeSpaceGB & " Go" & vbCrLf & vbCrLf

            If freeSpace < folderSize Then
                spaceInfo &= "❌ Espace insuffisant." & vbCrLf &
                        "Veuillez utiliser une clé USB plus grande."
                MessageBox.Show(spaceInfo, "Espace insuffisant", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Else
                spaceInfo &= "✅ L'espace est suffisant." & vbCrLf &
                        "La création peut commencer."
                ' Any result other than OK, including closing the box, cancels.
                If MessageBox.Show(spaceInfo, "Vérification espace disque",
                                   MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> DialogResult.OK Then
                    Exit Sub
                End If
            End If
        End If

        ' Avertissement sur la perte de données
        If MessageBox.Show("ATTENTION !" & vbCrLf &
                           "Le lecteur sélectionné va être FORMATÉ." & vbCrLf &
                           "Toutes les données seront perdues." & vbCrLf & vbCrLf &
                           "Continuer ?",
                           "Confirmation",
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub

        Try
            ' Démarrage de la création de la clé USB bootable
            spinner.Visible = True
            progress.Visible = True
            lblPercent.Visible = True
            lblTimeRemaining.Visible = True
            lblChooseDrive.Enabled = False
            Label1.Enabled = False
            Label2.Enabled = False
            Label3.Enabled = False
            Label4.Enabled = False
            Label5.Enabled = False
            Label6.Enabled = False
            lblLaunch.Visible = False
            lblCancel.Visible = True

            ' Mise à jour de l'interface utilisateur
            lblTimeRemaining.Text = "Création de la clé usb, un instant..."
            processStart = DateTime.Now

            ' Lancer un processus qui fait le vrai travail de création de la clé bootable
            Await CreateBootableUsb(txtDrive.Text)
            ' Annuler has already reset the panel.
            If forceStopUsb Then Exit Sub

            ' Si tout se déroule bien
            spinner.Visible = False
            progress.Value = 100
            Me.lblPercent.Text = "100 %"
            lblTimeRemaining.Text = "La clé USB bootable a été créée avec succès."

            MessageBox.Show("La clé USB bootable a été créée avec succès.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            spinner.Visible = False
            ' After an error the progress bar and percentage stay visible; only the spinner is
            ' hidden.
            lblTimeRemaining.Text = "Erreur :"
            MessageBox.Show(ex.Message, "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Réactiver l'UI
            lblChooseDrive.Enabled = True
            Label1.Enabled = True
            Label2.Enabled = True
            Label3.Enabled = True
            Label4.Enabled = True
            Label5.Enabled = True
            Label6.Enabled = True
            ' Unlike the copy path, the UI is restored after every outcome, whether success or
            ' error.
            lblCancel.Visible = False
            lblLaunch.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Generates the WinPE folder beside the program with the Windows ADK's copype when it is
    ''' missing, then formats the key and writes the WinPE media onto it with MakeWinPEMedia. Each
    ''' tool is awaited without blocking the UI thread, and an exit code other than 0 throws. Annuler
    ''' kills the running tool and sets forceStopUsb, and the function then returns quietly.
    ''' </summary>
    Private Async Function CreateBootableUsb(drive As String) As Task
        forceStopUsb = False
        If Not IsAdministrator() Then
            Throw New UnauthorizedAccessException("Les droits administrateur sont nécessaires pour créer la clé USB bootable.")
        End If

        Dim winPePath As String = Path.Combine(Application.StartupPath, "WinPE")
        Dim runTool As Func(Of String, String, Task) =
            Async Function(fileName As String, arguments As String) As Task
                Dim startInfo As New ProcessStartInfo(fileName, arguments) With {
                    .UseShellExecute = False,
                    .CreateNoWindow = True,
                    .WindowStyle = ProcessWindowStyle.Hidden
                }
                Using toolProcess As Process = Process.Start(startInfo)
                    usbToolProcess = toolProcess
                    Await Task.Run(Sub() toolProcess.WaitForExit())
                    usbToolProcess = Nothing
                    If toolProcess.ExitCode <> 0 AndAlso Not forceStopUsb Then
                        Throw New Exception($"{fileName} a échoué (code {toolProcess.ExitCode}).")
                    End If
                End Using
            End Function

        UI(Sub()
               progress.Value = 0
               lblPercent.Text = "0 %"
           End Sub)
        SetTargetProgress(5)

        ' Génération de l'environnement WinPE (Windows ADK)
        If Not Directory.Exists(winPePath) Then
            Await runTool("copype.cmd", $"amd64 ""{winPePath}""")
            ' A generation stopped half-way is removed, so that the next launch generates it again.
            If forceStopUsb AndAlso Directory.Exists(winPePath) Then Directory.Delete(winPePath, True)
        End If
        If forceStopUsb Then Return
        SetTargetProgress(50)

        ' Formatage de la clé et écriture du média WinPE ("E:\" devient "E:")
        Await runTool("MakeWinPEMedia.cmd", $"/UFD /F ""{winPePath}"" {drive.TrimEnd("\"c)}")
        If forceStopUsb Then Return
        SetTargetProgress(95)
    End Function

End Class

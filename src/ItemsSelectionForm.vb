''' <summary>
''' Builds, in code, a fixed-size dialog where the user gathers file and folder paths into
''' SelectedPaths, with each path also shown in the list box. The two add handlers open the system
''' pickers and append only paths not yet in SelectedPaths, so the list and the list box stay in the
''' same order without duplicates. Confirm and Cancel set DialogResult before closing, so a caller
''' using ShowDialog can tell which button ended the dialog, while SelectedPaths keeps its contents
''' either way.
''' </summary>
Public Class ItemsSelectionForm

    ''' <summary>
    ''' Filled in the order paths are picked; nothing here ever removes an entry.
    ''' </summary>
    Public Property SelectedPaths As New List(Of String)

    Public Sub New()
        Me.Text = "Sélection des éléments à copier"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.Width = 700
        Me.Height = 500

        ' Liste des éléments sélectionnés (agrandie)
        lstItems = New ListBox()
        lstItems.Left = 15
        lstItems.Top = 15
        ' Measured from ClientSize rather than Width, so the 15-pixel margins sit inside the
        ' window borders.
        lstItems.Width = Me.ClientSize.Width - 30
        lstItems.Height = 300
        lstItems.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        ' Bouton pour ajouter des fichiers
        btnAddFiles = New Button With {
            .Text = "Ajouter fichiers",
            .Left = 15,
            .Top = lstItems.Bottom + 15,
            .Width = 200,
            .Height = 40
        }

        ' Bouton pour ajouter un dossier
        btnAddFolder = New Button With {
            .Text = "Ajouter dossier",
            .Left = btnAddFiles.Right + 10,
            .Top = btnAddFiles.Top,
            .Width = 200,
            .Height = 40
        }

        ' Boutons Valider/Annuler (agrandis)
        btnOk = New Button With {.Text = "Valider", .Width = 120, .Height = 40}
        btnCancel = New Button With {.Text = "Annuler", .Width = 120, .Height = 40}

        ' These positions read ClientSize, so they rely on Width and Height having been set above;
        ' Cancel ends 15 pixels from the right edge and OK sits 10 pixels to its left.
        btnCancel.Left = Me.ClientSize.Width - btnCancel.Width - 15
        btnOk.Left = btnCancel.Left - btnOk.Width - 10
        btnOk.Top = Me.ClientSize.Height - btnOk.Height - 15
        btnCancel.Top = btnOk.Top

        ' Ajout des contrôles
        Me.Controls.AddRange({lstItems, btnAddFiles, btnAddFolder, btnOk, btnCancel})

        ' Événements
        AddHandler btnAddFiles.Click, AddressOf AddFiles
        AddHandler btnAddFolder.Click, AddressOf AddFolder
        AddHandler btnOk.Click, AddressOf Confirm
        AddHandler btnCancel.Click, AddressOf Cancel
    End Sub

    Private Sub AddFiles(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Multiselect = True
            dlg.Title = "Choisir des fichiers à copier"
            ' Closing the picker without OK leaves both the list and the list box unchanged.
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                For Each f In dlg.FileNames
                    ' The check compares exact strings, so two paths that differ only in letter
                    ' case both get added.
                    If Not SelectedPaths.Contains(f) Then
                        SelectedPaths.Add(f)
                        lstItems.Items.Add(f)
                    End If
                Next
            End If
        End Using
    End Sub

    Private Sub AddFolder(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Choisir un dossier à copier"
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' A folder is stored as one path; its contents are not listed.
                If Not SelectedPaths.Contains(dlg.SelectedPath) Then
                    SelectedPaths.Add(dlg.SelectedPath)
                    lstItems.Items.Add(dlg.SelectedPath)
                End If
            End If
        End Using
    End Sub

    Private Sub Confirm(sender As Object, e As EventArgs)
        ' Setting DialogResult before closing is what the caller's ShowDialog returns.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class

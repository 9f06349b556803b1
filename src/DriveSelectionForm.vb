' Shows a modal dialog that lists the ready drives and returns the one the user confirms. The
' constructor builds a list and two buttons, then fills the list through LoadDrives. Each entry
' starts with the drive's root name, and BtnOK_Click cuts that back to the letter and colon, then
' stores it with a backslash as SelectedDrive. Callers read SelectedDrive once the dialog returns
' OK; after a cancel it stays empty.
Imports System.IO
Imports System.Collections.Generic
Imports System.Windows.Forms

Public Class DriveSelectionForm
    Inherits Form

    Private lst As ListBox
    Private btnOK, btnCancel As Button
    Private lblLaunch, lblCancel As Label
    Private driveLetters As New List(Of String)
    Private _selectedDrive As String = ""


    Public Sub New()
        Me.Text = "Choisir un lecteur"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ClientSize = New Size(550, 500)
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' ListBox
        lst = New ListBox()
        lst.Dock = DockStyle.Top
        ' The list fills the top 420 pixels of the 500-pixel client area, which leaves room for
        ' the buttons at y 440.
        lst.Height = 420
        lst.Font = New Font("Segoe UI", 10)
        Me.Controls.Add(lst)

        ' OK Button
        btnOK = New Button()
        btnOK.Text = "OK"
        btnOK.Width = 80
        btnOK.Height = 40
        btnOK.Left = 80
        btnOK.Top = 440
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        Me.Controls.Add(btnOK)

        ' Cancel Button
        btnCancel = New Button()
        btnCancel.Text = "Annuler"
        btnCancel.Width = 110
        btnCancel.Height = 40
        btnCancel.Left = 180
        btnCancel.Top = 440
        AddHandler btnCancel.Click, AddressOf BtnCancel_Click
        Me.Controls.Add(btnCancel)

        LoadDrives()
    End Sub

    Private Sub LoadDrives()
        lst.Items.Clear()
        driveLetters.Clear()
        For Each d As DriveInfo In DriveInfo.GetDrives()
            ' Drives that are not ready are skipped, because reading their volume label or size
            ' would throw.
            If d.IsReady Then
                driveLetters.Add(d.Name)
                Dim label As String = d.Name
                If d.Name.StartsWith("C:\", StringComparison.OrdinalIgnoreCase) Then
                    label &= " [Windows]"
                End If
                If Not String.IsNullOrEmpty(d.VolumeLabel) Then
                    label &= " - " & d.VolumeLabel
                End If
                Try
                    ' If reading the size throws, the drive is still listed, with a note that its
                    ' size is unknown.
                    label &= " (" & FormatBytes(d.TotalSize) & ")"
                Catch ex As Exception
                    label &= " (taille inconnue)"
                End Try
                lst.Items.Add(label)
            End If
        Next
        ' Selecting the first entry lets OK work without a click. An empty list leaves the index
        ' at -1, and OK then shows a message instead of closing.
        If lst.Items.Count > 0 Then lst.SelectedIndex = 0
    End Sub

    Private Function FormatBytes(bytes As Long) As String
        If bytes <= 0 Then Return "0 B"
        Dim sizes = {"B", "KB", "MB", "GB", "TB"}
        Dim order = 0
        Dim len As Double = bytes
        ' The value is divided by 1024 until it drops below 1024 or reaches TB: 500,107,862,016
        ' bytes passes through KB and MB and ends as 465.76 GB. N2 uses the current culture's
        ' separators.
        While len >= 1024 AndAlso order < sizes.Length - 1
            order += 1
            len = len / 1024
        End While
        Return $"{len:N2} {sizes(order)}"
    End Function

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        If lst.SelectedIndex < 0 Then
            MessageBox.Show("Sélectionne un lecteur.")
            Return
        End If
        Dim str = lst.SelectedItem.ToString()
        Dim letter As String = ""
        If str.Length >= 2 Then
            ' Each label begins with a root name such as D:\, so its first two characters give D:,
            ' and the backslash is added back below.
            letter = str.Substring(0, 2)
        Else
            letter = str
        End If
        _selectedDrive = letter & "\"
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Public ReadOnly Property SelectedDrive As String
        Get
            Return _selectedDrive
        End Get
    End Property

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub DriveSelectionForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

End Class

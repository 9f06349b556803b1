Partial Public Class Form1
    Inherits Form

    ' --- UI Elements ---
    Friend WithEvents Panel2 As Panel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents tblBarre As Panel
    Friend WithEvents lblMinimize As Label
    Friend WithEvents lblMaximize As Label
    Friend WithEvents lblClose As Label
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Panel6 As Panel
    Private selectedLabel As Label
    Private spinner3 As CircularSpinner
    Private progress3 As RoundedProgressBar
    Private lblPercent3 As Label
    Private lblTimeRemaining3 As Label
    ' --- Timers ---
    Private WithEvents progressTimer As Timer
    Private WithEvents progressTimer3 As Timer
    Private WithEvents progressTimer4 As Timer
    Private WithEvents progressTimer5 As Timer
    ' --- Cancellation handling ---
    Private cancellationTokenSource3 As System.Threading.CancellationTokenSource
    Private cancellationTokenSource4 As System.Threading.CancellationTokenSource
    Private cancellationTokenSource5 As System.Threading.CancellationTokenSource
    Private isCopying3 As Boolean
    Private isCopying4 As Boolean
    Private isCopying5 As Boolean
    Private Win11Blue As System.Drawing.Color = Color.FromArgb(0, 120, 212)
    Private processStart As DateTime
    '----------------------------------------------------------------------
    ' Fonctions utilitaires et initialisation
    '----------------------------------------------------------------------

    ''' <summary>
    ''' Configure la fenêtre principale et initialise les éléments UI
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Configuration de la fenêtre principale
        ConfigureMainWindow()

        ' Initialisation des composants pour chaque panel
        InitPanel3Controls()
        ' These run before LoadLogos, so every panel's own controls are drawn above its logo.
        InitPanel4Controls()
        InitPanel5Controls()
        InitPanel6Controls()

        ' Chargement des images
        LoadLogos()

        ' Positionnement et visibilité initiale
        Panel2.BringToFront()
        CenterPictureBox()
    End Sub

    ''' <summary>
    ''' Thread.Sleep blocks the UI thread, so closing waits up to 1 s when both copies are running.
    ''' The close is never cancelled, so each copy gets only its 500 ms to observe the token before
    ''' the form goes away.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Déclenche l'annulation pour les deux onglets si une copie est en cours
        If isCopying4 AndAlso cancellationTokenSource4 IsNot Nothing Then
            cancellationTokenSource4.Cancel()
            System.Threading.Thread.Sleep(500) ' Petite pause pour permettre à la copie de s'annuler
        End If

        If isCopying5 AndAlso cancellationTokenSource5 IsNot Nothing Then
            cancellationTokenSource5.Cancel()
            System.Threading.Thread.Sleep(500) ' Petite pause pour permettre à la copie de s'annuler
        End If
    End Sub

    ''' <summary>
    ''' Configure la fenêtre principale avec les dimensions optimales
    ''' </summary>
    Private Sub ConfigureMainWindow()
        ' Obtenir les dimensions de l'écran
        Dim screenWidth As Integer = Screen.PrimaryScreen.WorkingArea.Width
        Dim screenHeight As Integer = Screen.PrimaryScreen.WorkingArea.Height

        ' Calculer la leftMargin pour placer la fenêtre avec un cadre égal de chaque côté
        Dim leftMargin As Integer = CInt(screenWidth * 0.20) ' 20% de la largeur de l'écran pour les margins gauche et droite
        ' On a height of 1040 this gives topMargin 156 and height 728.
        Dim topMargin As Integer = CInt(screenHeight * 0.15) ' 15% de la hauteur de l'écran pour les margins haut et bas

        ' Redimensionner pour un effet de cadre (margins symétriques)
        Me.Width = screenWidth - (leftMargin * 2)
        Me.Height = screenHeight - (topMargin * 2)

        ' Positionner au centre avec des margins symétriques
        Me.Left = Screen.PrimaryScreen.WorkingArea.Left + leftMargin
        Me.Top = Screen.PrimaryScreen.WorkingArea.Top + topMargin

        ' Ajuster le padding des labels pour les aligner avec le texte dans les panels
        Label1.Padding = New Padding(20, 0, 0, 0)
        Label2.Padding = New Padding(20, 0, 0, 0)
        Label3.Padding = New Padding(20, 0, 0, 0)
        Label4.Padding = New Padding(20, 0, 0, 0)
        Label5.Padding = New Padding(20, 0, 0, 0)
        Label6.Padding = New Padding(20, 0, 0, 0)

        ' Configuration des labels de gestion de fenêtres
        For Each lbl As Label In {lblMinimize, lblMaximize, lblClose}
            ' AutoSize must be off, or the fixed 90x30 size would be replaced by the text size.
            lbl.AutoSize = False
            lbl.Size = New Size(90, 30)
            lbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            lbl.Dock = DockStyle.Right
            lbl.Margin = New Padding(5, 0, 5, 0)
            lbl.Cursor = Cursors.Hand
        Next

        ' Sélection initiale de l'onglet
        selectedLabel = Label1
        Label1.BackColor = Color.FromArgb(0, 0, 192)

        ' Configuration des timers
        progressTimer.Interval = 50       ' mis à jour vite pour un effet fluide
        progressTimer4.Interval = 30      ' plus fluide
        progressTimer5.Interval = 30      ' plus fluide
    End Sub

    ''' <summary>
    ''' Charge les images nécessaires
    ''' </summary>
    Private Sub LoadLogos()
        ' ========== Logo pour Sauvegarde Externe =========
        Dim pbSauvegarde As New PictureBox() With {
            .Name = "pbSauvegarde"
        }

        ' Image.FromFile keeps the file open while the image lives. Any load failure is swallowed
        ' and leaves an empty picture box.
        Try
            pbSauvegarde.Image = Image.FromFile(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sauvegardesys.png"))
        Catch ex As Exception
            pbSauvegarde.Image = Nothing
        End Try

        ' The logo is the same 400x400 as spinner3.
        pbSauvegarde.Width = 400
        pbSauvegarde.Height = 400
        ' Positionner l'image à 15 pixels de la gauche, 5 pixels du haut
        pbSauvegarde.Left = 15
        pbSauvegarde.Top = 5
        ' Permettre à l'image d'être agrandie ou réduite pour s'ajuster à la taille du PictureBox
        pbSauvegarde.SizeMode = PictureBoxSizeMode.Zoom
        pbSauvegarde.BackColor = Color.Transparent
        ' Ancrage gauche/haut pour que l'image reste positionnée par rapport au coin supérieur gauche du conteneur
        pbSauvegarde.Anchor = AnchorStyles.Left Or AnchorStyles.Top

        ' LoadLogos runs after InitPanel3Controls, so this logo is added last and sits below the
        ' spinner and labels in z-order.
        Panel3.Controls.Add(pbSauvegarde)

        ' ========== Logos pour Sauvegarde Interne ==========
        ' 1. Logo pour le Disque Dur (Panel4)
        Dim pbDisqueDur As New PictureBox() With {
            .Name = "pbDisqueDur"
        }

        Try
            pbDisqueDur.Image = Image.FromFile(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "disquedur.png"))
        Catch ex As Exception
            pbDisqueDur.Image = Nothing
        End Try

        pbDisqueDur.Width = 400
        pbDisqueDur.Height = 400
        pbDisqueDur.Left = 15
        pbDisqueDur.Top = 5
        pbDisqueDur.SizeMode = PictureBoxSizeMode.Zoom
        pbDisqueDur.BackColor = Color.Transparent
        pbDisqueDur.Anchor = AnchorStyles.Left Or AnchorStyles.Top

        Panel4.Controls.Add(pbDisqueDur)

        ' 2. Logo pour les Dossiers (Panel5)
        Dim pbDossiers As New PictureBox() With {
            .Name = "pbDossiers"
        }

        Try
            pbDossiers.Image = Image.FromFile(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dossiers.png"))
        Catch ex As Exception
            pbDossiers.Image = Nothing
        End Try

        pbDossiers.Width = 400
        pbDossiers.Height = 400
        pbDossiers.Left = 15
        pbDossiers.Top = 5
        pbDossiers.SizeMode = PictureBoxSizeMode.Zoom
        pbDossiers.BackColor = Color.Transparent
        pbDossiers.Anchor = AnchorStyles.Left Or AnchorStyles.Top

        Panel5.Controls.Add(pbDossiers)

        ' ========== Logo pour Sauvegarde Système (Panel6) ==========
        Dim pbUsbLogo As New PictureBox() With {
            .Name = "pbUsbLogo"
        }

        Try
            pbUsbLogo.Image = Image.FromFile(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "usb_windows.png"))
        Catch ex As Exception
            pbUsbLogo.Image = Nothing
        End Try

        ' Anchor is left at its default of Top and Left, which matches the other three logos.
        pbUsbLogo.Width = 400
        pbUsbLogo.Height = 400
        pbUsbLogo.Left = 15
        pbUsbLogo.Top = 5
        pbUsbLogo.SizeMode = PictureBoxSizeMode.Zoom
        pbUsbLogo.BackColor = Color.Transparent
        Panel6.Controls.Add(pbUsbLogo)
    End Sub

    ''' <summary>
    ''' Initialise les contrôles pour Panel3 (Sauvegarde externe)
    ''' </summary>
    Private Sub InitPanel3Controls()
        ' When Panel3 is missing, spinner3, progress3, lblPercent3 and lblTimeRemaining3 stay
        ' Nothing. Any code using them must allow for that.
        If Panel3 Is Nothing Then Exit Sub

        ' Spinner
        spinner3 = New CircularSpinner()
        spinner3.Size = New Size(400, 400)
        spinner3.SpinnerColor = Win11Blue
        spinner3.Visible = False
        Panel3.Controls.Add(spinner3)

        ' Barre de progression
        progress3 = New RoundedProgressBar()
        progress3.Width = 240
        progress3.Height = 10
        progress3.Value = 0
        progress3.Visible = False
        Panel3.Controls.Add(progress3)

        ' Pourcentage
        lblPercent3 = New Label()
        lblPercent3.Text = ""
        lblPercent3.Font = New Font("Segoe UI", 35, FontStyle.Bold)
        lblPercent3.ForeColor = Color.Black
        lblPercent3.AutoSize = True
        lblPercent3.BackColor = Color.Transparent
        lblPercent3.Visible = False
        Panel3.Controls.Add(lblPercent3)
        ' Controls.Add places a new control below the ones added earlier. BringToFront lifts the
        ' percentage above the spinner, which was added first.
        lblPercent3.BringToFront()

        ' Texte de préparation / fichier en cours
        lblTimeRemaining3 = New Label()
        ' The text is set now but stays hidden until the label is made visible.
        lblTimeRemaining3.Text = "Préparation de la copie..."
        lblTimeRemaining3.Font = New Font("Segoe UI", 12)
        lblTimeRemaining3.ForeColor = Color.Black
        lblTimeRemaining3.AutoSize = False
        lblTimeRemaining3.Height = 40
        lblTimeRemaining3.Width = 600
        lblTimeRemaining3.BackColor = Color.Transparent
        lblTimeRemaining3.TextAlign = ContentAlignment.MiddleCenter
        lblTimeRemaining3.Visible = False
        Panel3.Controls.Add(lblTimeRemaining3)

        CreatePanel3SelectionControls()

        ' Positionnement
        PositionPanel3Controls()
    End Sub

End Class

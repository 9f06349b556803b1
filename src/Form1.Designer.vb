<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        progressTimer = New Timer(components)
        progressTimer3 = New Timer(components)
        progressTimer4 = New Timer(components)
        progressTimer5 = New Timer(components)
        Panel1 = New Panel()
        Label6 = New Label()
        Label5 = New Label()
        Label4 = New Label()
        Label3 = New Label()
        Label2 = New Label()
        Label1 = New Label()
        PictureBox1 = New PictureBox()
        tblBarre = New Panel()
        PictureBox2 = New PictureBox()
        lblMinimize = New Label()
        lblMaximize = New Label()
        lblClose = New Label()
        Panel2 = New Panel()
        PictureBox3 = New PictureBox()
        Panel3 = New Panel()
        Panel4 = New Panel()
        Panel5 = New Panel()
        Panel6 = New Panel()
        Panel1.SuspendLayout()
        tblBarre.SuspendLayout()
        Panel2.SuspendLayout()
        SuspendLayout()
        ' 
        ' Panel1
        ' 
        Panel1.BackColor = Color.FromArgb(1, 119, 215)
        Panel1.Controls.Add(Label6)
        Panel1.Controls.Add(Label5)
        Panel1.Controls.Add(Label4)
        Panel1.Controls.Add(Label3)
        Panel1.Controls.Add(Label2)
        Panel1.Controls.Add(Label1)
        Panel1.Controls.Add(PictureBox1)
        Panel1.Dock = DockStyle.Left
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(230, 660)
        ' 
        ' Label1 … Label6
        ' 
        InitializeMenuLabel(Label1, "Label1", "Accueil")
        InitializeMenuLabel(Label2, "Label2", "Sauvegarde externe")
        InitializeMenuLabel(Label3, "Label3", "Disque dur")
        InitializeMenuLabel(Label4, "Label4", "Dossiers")
        InitializeMenuLabel(Label5, "Label5", "Clé USB bootable")
        InitializeMenuLabel(Label6, "Label6", "Sauvegarde pro")
        Label6.Dock = DockStyle.Bottom
        Label6.Cursor = Cursors.Default
        ' 
        ' PictureBox1
        ' 
        PictureBox1.Dock = DockStyle.Top
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(230, 120)
        PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
        ' 
        ' tblBarre
        ' 
        tblBarre.BackColor = Color.FromArgb(0, 90, 170)
        tblBarre.Controls.Add(PictureBox2)
        tblBarre.Controls.Add(lblMinimize)
        tblBarre.Controls.Add(lblMaximize)
        tblBarre.Controls.Add(lblClose)
        tblBarre.Dock = DockStyle.Top
        tblBarre.Name = "tblBarre"
        tblBarre.Size = New Size(960, 30)
        ' 
        ' PictureBox2
        ' 
        PictureBox2.Dock = DockStyle.Left
        PictureBox2.Name = "PictureBox2"
        PictureBox2.Size = New Size(30, 30)
        PictureBox2.SizeMode = PictureBoxSizeMode.Zoom
        ' 
        ' lblMinimize, lblMaximize, lblClose
        ' 
        lblMinimize.ForeColor = Color.White
        lblMinimize.Name = "lblMinimize"
        lblMinimize.Text = "_"
        lblMaximize.ForeColor = Color.White
        lblMaximize.Name = "lblMaximize"
        lblMaximize.Text = "□"
        lblClose.ForeColor = Color.White
        lblClose.Name = "lblClose"
        lblClose.Text = "X"
        ' 
        ' Panel2
        ' 
        Panel2.BackColor = Color.White
        Panel2.Controls.Add(PictureBox3)
        Panel2.Dock = DockStyle.Fill
        Panel2.Name = "Panel2"
        ' 
        ' PictureBox3
        ' 
        PictureBox3.Name = "PictureBox3"
        PictureBox3.Size = New Size(400, 400)
        PictureBox3.SizeMode = PictureBoxSizeMode.Zoom
        ' 
        ' Panel3 … Panel6
        ' 
        For Each contentPanel As Panel In {Panel3, Panel4, Panel5, Panel6}
            contentPanel.BackColor = Color.White
            contentPanel.Dock = DockStyle.Fill
            contentPanel.Visible = False
        Next
        Panel3.Name = "Panel3"
        Panel4.Name = "Panel4"
        Panel5.Name = "Panel5"
        Panel6.Name = "Panel6"
        ' 
        ' Form1
        ' 
        AutoScaleMode = AutoScaleMode.None
        BackColor = Color.White
        ClientSize = New Size(960, 700)
        Controls.Add(Panel2)
        Controls.Add(Panel3)
        Controls.Add(Panel4)
        Controls.Add(Panel5)
        Controls.Add(Panel6)
        Controls.Add(Panel1)
        Controls.Add(tblBarre)
        FormBorderStyle = FormBorderStyle.None
        Name = "Form1"
        StartPosition = FormStartPosition.Manual
        Text = "Sauvegarde pro"
        Panel1.ResumeLayout(False)
        tblBarre.ResumeLayout(False)
        Panel2.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Private Sub InitializeMenuLabel(label As Label, name As String, text As String)
        label.AutoSize = False
        label.BackColor = Color.FromArgb(1, 119, 215)
        label.Cursor = Cursors.Hand
        label.Dock = DockStyle.Top
        label.Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)
        label.ForeColor = Color.White
        label.Name = name
        label.Size = New Size(230, 50)
        label.Text = text
        label.TextAlign = ContentAlignment.MiddleLeft
    End Sub

    Friend WithEvents Panel1 As Panel
End Class

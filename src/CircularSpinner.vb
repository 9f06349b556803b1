' Draws a 270-degree arc that spins while a bold label sits centered over it. A timer owned by the
' control advances a start angle and invalidates the control, and each repaint draws the arc from
' that angle in the chosen color and thickness. The constructor creates and starts the timer, and
' Dispose releases it.
Imports System.Drawing.Drawing2D
Public Class CircularSpinner
    Inherits Control

    Private angle As Integer = 0
    Private WithEvents tmr As Timer
    Public Property LineThickness As Integer = 6
    Public Property SpinnerColor As Color = Color.FromArgb(0, 120, 212)
    Private _speed As Integer = 5
    Public Property Speed As Integer
        Get
            Return _speed
        End Get
        Set(value As Integer)
            _speed = value
            ' Timer intervals are in milliseconds and must be at least 1. The null check means a
            ' value set before the constructor creates the timer is only stored; the constructor
            ' then reads it.
            If tmr IsNot Nothing Then tmr.Interval = _speed
        End Set
    End Property

    ' Ajoute un Label au contrôle
    Private ReadOnly lblPercent As New Label
    Public Sub New()
        ' Activer le double-buffering
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint, True)

        Me.Size = New Size(150, 150)
        Me.BackColor = Color.White

        ' Configurer le Label
        lblPercent.Text = "0 %"
        lblPercent.Font = New Font("Segoe UI", 40, FontStyle.Bold)
        lblPercent.ForeColor = Color.Black
        lblPercent.BackColor = Color.Transparent
        lblPercent.AutoSize = True
        lblPercent.TextAlign = ContentAlignment.MiddleCenter

        ' Ajouter le Label au contrôle
        Me.Controls.Add(lblPercent)

        ' Centrer le Label (sera ajusté par le resize du contrôle)
        lblPercent.BringToFront()
        CenterLabel()
        tmr = New Timer()
        tmr.Interval = Speed
        tmr.Start()
    End Sub

    Private Sub CenterLabel()
        lblPercent.Left = (Me.Width - lblPercent.Width) \ 2
        ' Integer division splits the spare room evenly, so a 150-pixel control with a 110-pixel
        ' label gives an offset of 20.
        lblPercent.Top = (Me.Height - lblPercent.Height) \ 2
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        CenterLabel() ' Garder le label centré quand on redimensionne
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' Dessine un arc qui "tourne"
        Dim rect = New Rectangle(LineThickness, LineThickness, Width - LineThickness * 2, Height - LineThickness * 2)
        Using pen As New Pen(SpinnerColor, LineThickness)
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round
            ' The rectangle is inset by the thickness on each side so the stroke, which is
            ' centered on the path, stays inside the control: at 150x150 with thickness 6 it is
            ' (6, 6, 138, 138). The 270-degree sweep leaves a 90-degree gap that moves as the
            ' angle changes.
            e.Graphics.DrawArc(pen, rect, angle, 270)
        End Using
    End Sub

    Private Sub tmr_Tick(sender As Object, e As EventArgs) Handles tmr.Tick
        ' Each tick adds 6 degrees and wraps, so the angle stays between 0 and 354 and a full turn
        ' takes 60 ticks.
        angle = (angle + 6) Mod 360
        Invalidate()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Disposing the timer only when disposing is true stops ticks from invalidating a released
        ' control.
        If disposing Then tmr.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

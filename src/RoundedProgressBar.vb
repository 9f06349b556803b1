''' <summary>
''' Draws a horizontal progress bar with rounded ends: a full-width background track, then on top a
''' fill whose width is the Value percentage. Setting Value clamps it and invalidates the control,
''' so OnPaint redraws at the new width. Both shapes come from RoundedRect with the same
''' CornerRadius.
''' </summary>
Public Class RoundedProgressBar
    Inherits Control

    Private _value As Integer=0
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(v As Integer)
            ' Clamped to 0–100, so 150 becomes 100 and -5 becomes 0.
            _value = Math.Max(0, Math.Min(100, v))
            Invalidate()
        End Set
    End Property

    Public Property BarColor As Color = Color.FromArgb(0, 120, 212)
    Public Property BackgroundBarColor As Color = Color.FromArgb(230, 230, 230)
    Public Property CornerRadius As Integer = 8

    Public Sub New()
        ' The control paints itself entirely in OnPaint and is double-buffered, so the track and
        ' fill are composed off-screen before display.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        Size = New Size(120, 10)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim rect As New Rectangle(0, 0, Width, Height)

        ' Calcule la largeur de la barre de progression
        Dim progressWidth = CInt(Width * (_value / 100.0))
        ' With Width 120 and Value 25, the fill is CInt(120 × 0.25) = 30 pixels wide.
        Dim progressRect As New Rectangle(0, 0, progressWidth, Height)

        Using path = RoundedRect(rect, CornerRadius), progressPath = RoundedRect(progressRect, CornerRadius)
            Using bgBrush As New SolidBrush(BackgroundBarColor), barBrush As New SolidBrush(BarColor)
                e.Graphics.FillPath(bgBrush, path)
                ' At Value 0 the fill would have no width, so only the track is drawn.
                If progressWidth > 0 Then
                    e.Graphics.FillPath(barBrush, progressPath)
                End If
            End Using
        End Using
    End Sub


    Private Function RoundedRect(r As Rectangle, radius As Integer) As System.Drawing.Drawing2D.GraphicsPath
        Dim path As New System.Drawing.Drawing2D.GraphicsPath()
        ' Each corner arc fits a d×d square. The arcs go clockwise from the top-left corner, and
        ' CloseFigure joins the last arc back to the first.
        Dim d = radius * 2
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Class

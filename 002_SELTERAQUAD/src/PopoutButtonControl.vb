' A user control that paints four anti-aliased arrows, each pointing out towards a corner. All
' geometry is a fraction of the control's width and height, so the picture scales with the
' control. Each shaft runs from 0.35 in from the sides to the 0.05 margin, and each filled head
' has legs 0.4 of the size. For a 100x100 control, the top-left shaft runs from (35,35) to (5,5).
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class PopoutButtonControl
    Private Const dMARGIN_FRACTION As Single = 0.05F
    Private Const dARROW_FRACTION As Single = 0.3F
    Private Const dARROWHEAD_FRACTION As Single = 0.4F

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Draw four little arrows
        MyBase.OnPaint(e)

        Dim gr As Graphics = e.Graphics
        ' The caller's smoothing mode is saved and then restored at the end, because the Graphics
        ' belongs to the paint event.
        Dim sm As SmoothingMode = gr.SmoothingMode
        gr.SmoothingMode = SmoothingMode.AntiAlias

        ' This wipes the whole surface, including anything the base OnPaint drew.
        gr.Clear(SystemColors.Control)


        ' The arrows are drawn top-left, top-right, bottom-left, then bottom-right; mirrored
        ' corners use 1 minus the fraction.
        DrawArrow(gr, dARROW_FRACTION + dMARGIN_FRACTION, dARROW_FRACTION + dMARGIN_FRACTION, dMARGIN_FRACTION, dMARGIN_FRACTION)
        DrawArrow(gr, 1 - (dARROW_FRACTION + dMARGIN_FRACTION), dARROW_FRACTION + dMARGIN_FRACTION, 1 - dMARGIN_FRACTION, dMARGIN_FRACTION)
        DrawArrow(gr, dARROW_FRACTION + dMARGIN_FRACTION, 1 - (dARROW_FRACTION + dMARGIN_FRACTION), dMARGIN_FRACTION, 1 - dMARGIN_FRACTION)
        DrawArrow(gr, 1 - (dARROW_FRACTION + dMARGIN_FRACTION), 1 - (dARROW_FRACTION + dMARGIN_FRACTION), 1 - dMARGIN_FRACTION, 1 - dMARGIN_FRACTION)


        gr.SmoothingMode = sm
    End Sub
    Private Sub DrawArrow(ByVal g As Graphics, ByVal beginXFraction As Single, ByVal beginYFraction As Single, ByVal endXFraction As Single, ByVal endYFraction As Single)
        ' CInt rounds the scaled fractions to whole pixels.
        Dim begin_ As New Point(CInt(beginXFraction * Width), CInt(beginYFraction * Height))
        Dim end_ As New Point(CInt(endXFraction * Width), CInt(endYFraction * Height))
        Using p As New Pen(SystemColors.ControlText, 1)
            g.DrawLine(p, begin_, end_)
            ' Math.Sign of the shaft's direction makes each head leg run back from the tip along
            ' the edges; at 100x100, the top-left head is (5,5), (5,45), (45,5).
            Using b As New SolidBrush(SystemColors.ControlText)

                ' Arrowhead points out
                g.FillPolygon(b, _
                    New Point() { _
                    end_, _
                    New Point(end_.X, _
                              CInt(end_.Y - Math.Sign(end_.Y - begin_.Y) * _
                                  dARROWHEAD_FRACTION * Height)), _
                    New Point(CInt(end_.X - Math.Sign(end_.X - begin_.X) * _
                                  dARROWHEAD_FRACTION * Width), _
                              end_.Y) _
                    })
            End Using
        End Using
    End Sub
End Class

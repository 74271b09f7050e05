''' <summary>
''' A Label that draws its text itself onto its parent dbPanel's surface, at its own Left/Top, using
''' a caller-supplied StringFormat and a vertical alignment. Format is never created here, so it
''' must be assigned before SetLayout or painting. Mouse presses are passed up to the parent panel.
''' </summary>
Public Class dbLabel
    Inherits Label

    Public Format As StringFormat
    Public VerticalAlign As StringAlignment

    Public Sub SetLayout(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal hAlign As StringAlignment, ByVal vAlign As StringAlignment)
        Me.Left = x : Me.Top = y
        Me.Width = w : Me.Height = h
        Me.Format.Alignment = hAlign
        Me.VerticalAlign = vAlign
    End Sub


    ''' <summary>
    ''' Passing Nothing works because OnPaint ignores its argument and creates its own Graphics.
    ''' </summary>
    Public Sub Draw()
        OnPaint(Nothing)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The parent must be a dbPanel, or this conversion throws.
        Dim p As dbPanel = Me.Parent
        Dim g As Drawing.Graphics
        Dim size As Drawing.SizeF
        Dim brush As Drawing.SolidBrush
        Dim r As Drawing.Rectangle

        ' Drawing goes onto the parent's surface, so the rectangle is shifted by this label's Left
        ' and Top.
        g = p.CreateGraphics()
        size = g.MeasureString(Me.Text, Me.Font)
        brush = New Drawing.SolidBrush(Me.ForeColor)

        r = New Drawing.Rectangle(0, 0, Me.Width, Me.Height)
        Select Case Me.VerticalAlign
            Case StringAlignment.Center
                ' With Height 40 and a measured text height of 20, the text starts at Top + 10.
                r.Offset(Me.Left, Me.Top + (Me.Height - size.Height) / 2)
            Case StringAlignment.Far
                r.Offset(Me.Left, Me.Top + Me.Height - size.Height)
            Case StringAlignment.Near
                r.Offset(Me.Left, Me.Top)
        End Select

        g.DrawString(Me.Text, Me.Font, brush, r, Me.Format)
        ' The brush and the Graphics from CreateGraphics are disposed on every paint.
        brush.Dispose()
        g.Dispose()
    End Sub


    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim p As dbPanel = Me.Parent

        ' Presses on the label are handled by the parent panel's MyMouseDown.
        p.MyMouseDown(e)
    End Sub

End Class

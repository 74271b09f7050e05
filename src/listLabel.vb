''' <summary>
''' A Control that paints its text as a single line, centred both horizontally and vertically within
''' its own bounds. The NoClip flag lets text that is too long spill past the edges instead of being
''' cut off.
''' </summary>
Public Class listLabel
    Inherits Control

    Public Format As Drawing.StringFormat

    Public Sub New()
        Format = New Drawing.StringFormat
        Format.Alignment = Drawing.StringAlignment.Center
        Format.FormatFlags = Drawing.StringFormatFlags.NoWrap Or Drawing.StringFormatFlags.NoClip
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        Dim g As Drawing.Graphics = e.Graphics()
        Dim size As Drawing.SizeF
        Dim brush As Drawing.SolidBrush
        Dim rect As Drawing.Rectangle

        size = g.MeasureString(Me.Text, Me.Font)
        brush = New Drawing.SolidBrush(Me.ForeColor)
        rect = New Drawing.Rectangle(0, 0, Me.Width, Me.Height)
        ' With Height 30 and a text height of 18, the rectangle moves down 6, which centres the
        ' line vertically.
        rect.Offset(0, (Me.Height - size.Height) / 2)

        g.DrawString(Me.Text, Me.Font, brush, rect, Me.Format)
        brush.Dispose()
    End Sub
End Class

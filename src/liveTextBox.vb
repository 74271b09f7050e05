''' <summary>
''' A Control that paints its text as a single unclipped line. Left or right alignment comes from
''' Format, which defaults to Near. For Near and Far it widens the drawing rectangle and nudges it
''' sideways and up one pixel, then calls the base painter afterwards.
''' </summary>
Public Class liveTextBox
    Inherits Control

    Public Format As Drawing.StringFormat

    Public Sub New()
        Format = New StringFormat
        Format.Alignment = StringAlignment.Near
        Format.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        MyBase.OnPaintBackground(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As Drawing.Graphics = e.Graphics
        Dim r As Drawing.Rectangle = Me.ClientRectangle
        Dim brush As Drawing.SolidBrush
        Dim size As Drawing.SizeF

        brush = New SolidBrush(Me.ForeColor)
        size = g.MeasureString(Me.Text, Me.Font)
        Select Case Me.Format.Alignment
            Case StringAlignment.Center
            Case StringAlignment.Far
                ' Offset then Inflate(8, 0), which grows each side by 8. For width 100, Far spans
                ' x = -12 to 104 and Near spans x = -4 to 112. Center keeps the plain client
                ' rectangle.
                r.Offset(-4, -1) : r.Inflate(8, 0)
            Case StringAlignment.Near
                r.Offset(4, -1) : r.Inflate(8, 0)
        End Select

        g.DrawString(Me.Text, Me.Font, brush, r, Format)
        brush.Dispose()
        ' The base call comes after the text, so any Paint event handlers draw on top of it.
        MyBase.OnPaint(e)
    End Sub
End Class

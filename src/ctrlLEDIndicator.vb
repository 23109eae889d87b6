''' <summary>
''' Draws two small circular LEDs side by side, with exactly one shown lit in green and the other
''' shown dark. Toggle swaps which one is lit and repaints at once through CreateGraphics, while the
''' Paint handler redraws the same state whenever Windows asks for it. Both paths share m_ToggleFlag
''' and the fixed 10-pixel diameter.
''' </summary>
Public Class ctrlLEDIndicator
    Inherits System.Windows.Forms.UserControl
    Private m_Diameter As Long
    Private m_ToggleFlag As Boolean

#Region " Initialize "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_Diameter = 10
    End Sub
#End Region

    Private Sub Redraw(ByVal graphic As Drawing.Graphics)
        Dim intWidth As Long
        Dim intHeight As Long

        intHeight = Me.Height
        intWidth = Me.Width
        Try
            graphic.Clear(Me.BackColor)
            ' For example, with width 100, height 20 and diameter 10, the left LED goes at x =
            ' (50-10)/2-2 = 18 and the right one at (50+10)/2+2 = 32, both at y = 10-5 = 5, which
            ' leaves a 4-pixel gap. Any drawing error is ignored.
            DrawLED(graphic, CLng(((intWidth / 2 - m_Diameter) / 2) - 2), CLng(intHeight / 2 - m_Diameter / 2), m_ToggleFlag)
            DrawLED(graphic, CLng((intWidth / 2 + m_Diameter) / 2 + 2), CLng(intHeight / 2 - m_Diameter / 2), Not m_ToggleFlag)
        Catch ex As Exception
            ' Swallow
        End Try
    End Sub

    Friend Sub Toggle()
        Dim gr As Drawing.Graphics = Me.CreateGraphics()

        ' Because the two LEDs receive opposite flags, flipping this value swaps which one is
        ' green.
        m_ToggleFlag = Not m_ToggleFlag
        Redraw(gr)
        gr.Dispose()
    End Sub

    Private Sub ctrlLEDIndicator_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Redraw(e.Graphics)
    End Sub

    ''' <summary>
    ''' Fills a black disc of full diameter and then an inner disc 2 pixels smaller, offset by 1,
    ''' leaving a 1-pixel black ring. When backgroundflag is true, the inner disc takes BackColor
    ''' (off); otherwise it is green (on).
    ''' </summary>
    Private Sub DrawLED(ByVal graphic As Drawing.Graphics, ByVal x As Long, ByVal y As Long, ByVal backgroundflag As Boolean)
        Dim brush As Drawing.Brush
        Dim rectangle As Drawing.Rectangle

        brush = New Drawing.SolidBrush(Color.Black)
        rectangle = New Rectangle(0, 0, CInt(m_Diameter), CInt(m_Diameter))
        rectangle.Offset(CInt(x), CInt(y))
        graphic.FillEllipse(brush, rectangle)
        brush.Dispose()
        If backgroundflag Then
            brush = New Drawing.SolidBrush(Me.BackColor)
        Else
            brush = New Drawing.SolidBrush(Color.Green)
        End If
        rectangle = New Rectangle(0, 0, CInt(m_Diameter - 2), CInt(m_Diameter - 2))
        rectangle.Offset(CInt(x + 1), CInt(y + 1))
        graphic.FillEllipse(brush, rectangle)
        brush.Dispose()
    End Sub
End Class

''' <summary>
''' A flat button that paints itself: a filled face, a border and centred text, a hover colour
''' while the mouse is over it, and a look of its own while disabled.
''' </summary>
Public Class i68BevelButton
    Inherits Button

    Public Enum DisabledModes
        ''' <summary>A disabled button keeps its colours.</summary>
        KeepColor
        ''' <summary>A disabled button is painted faded.</summary>
        Blur
    End Enum

    Public Property BorderColor As Color = Color.Silver
    Public Property BorderSize As Single = 1
    Public Property BorderStyle As ButtonBorderStyle = ButtonBorderStyle.Solid
    Public Property HoverColor As Color = Color.Silver
    ''' <summary>
    ''' The hover colour is used only while this is True; otherwise the face stays BackColor under
    ''' the mouse.
    ''' </summary>
    Public Property IsMouseActive As Boolean
    Public Property DisabledMode As DisabledModes = DisabledModes.KeepColor
    ''' <summary>
    ''' Set by OnMouseEnter and OnMouseLeave. OnPaint reads it to choose the face colour.
    ''' </summary>
    Dim isMouseOver As Boolean

    Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        FlatStyle = FlatStyle.Flat
    End Sub

    Public Sub Enable()
        Enabled = True
    End Sub

    Public Sub Disable()
        Enabled = False
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        isMouseOver = True
        ' Invalidate forces a repaint, so the hover colour appears at once.
        Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        isMouseOver = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        ' The hover colour needs all three conditions, so a disabled button never shows it.
        Dim faceColor = If(IsMouseActive AndAlso isMouseOver AndAlso Enabled, HoverColor, BackColor)
        Dim textColor = ForeColor
        If Not Enabled AndAlso DisabledMode = DisabledModes.Blur Then
            ' The RGB values are kept and the alpha becomes a third of its value: an opaque 255
            ' face becomes 85.
            faceColor = Color.FromArgb(faceColor.A \ 3, faceColor)
            ' Disabled text is set to a fixed alpha of 120, whatever the ForeColor's own alpha is.
            textColor = Color.FromArgb(120, textColor)
        End If
        ' The background is cleared to the parent's colour first, so a translucent face blends
        ' with the parent and not with stale pixels.
        pevent.Graphics.Clear(If(Parent IsNot Nothing, Parent.BackColor, BackColor))
        Using faceBrush As New SolidBrush(faceColor)
            pevent.Graphics.FillRectangle(faceBrush, ClientRectangle)
        End Using
        ' CInt rounds to the nearest even number, so 1.5 gives 2 and 2.5 also gives 2.
        Dim size = CInt(BorderSize)
        ControlPaint.DrawBorder(pevent.Graphics, ClientRectangle, BorderColor, size, BorderStyle, BorderColor, size, BorderStyle, BorderColor, size, BorderStyle, BorderColor, size, BorderStyle)
        TextRenderer.DrawText(pevent.Graphics, Text, Font, ClientRectangle, textColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub
End Class

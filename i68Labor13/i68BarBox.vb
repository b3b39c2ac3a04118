''' <summary>
''' A small progress bar: a box of BoxColor filled with BarColor in proportion of Value to Maximum.
''' </summary>
Public Class i68BarBox
    Inherits Control

    ''' <summary>
    ''' Starts at 100, so a newly created bar treats Value as a percentage until a caller sets
    ''' Maximum.
    ''' </summary>
    Dim myMaximum As Integer = 100
    Dim myValue As Integer
    Public Property BarColor As Color = Color.DarkOrange
    Public Property BoxColor As Color = Color.DimGray

    Sub New()
        ' All painting goes through OnPaint into a double buffer, so frequent Value updates during
        ' a long job redraw without flicker.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Size = New Size(355, 10)
    End Sub

    Public Property Maximum As Integer
        Get
            Return myMaximum
        End Get
        Set(ByVal value As Integer)
            myMaximum = value
            Invalidate()
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return myValue
        End Get
        Set(ByVal value As Integer)
            ' The value is stored without clamping; OnPaint limits it to Maximum when it draws.
            myValue = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Using boxBrush As New SolidBrush(BoxColor), barBrush As New SolidBrush(BarColor)
            e.Graphics.FillRectangle(boxBrush, ClientRectangle)
            ' The bar width is Width times the Value/Maximum ratio: at Width 355, Value 40 and
            ' Maximum 100 it is 355*40/100 = 142 pixels. A Value above Maximum fills the whole
            ' box. When Maximum is 0 or less, only the box is drawn, so the division never runs.
            If myMaximum > 0 Then e.Graphics.FillRectangle(barBrush, 0, 0, CInt(Width * Math.Min(myValue, myMaximum) / myMaximum), Height)
        End Using
    End Sub
End Class

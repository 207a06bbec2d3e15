' Stand-in for Microsoft.VisualBasic.PowerPacks, which is not to be had here: only the members that fNode.Designer.vb sets.
' A ShapeContainer is a control that draws the borders of its rectangle shapes.
Namespace Global.Microsoft.VisualBasic.PowerPacks
    Public MustInherit Class Shape
        Public Property Name As String
    End Class

    Public Class RectangleShape
        Inherits Shape
        Public Property BackColor As Color
        Public Property BorderColor As Color = Color.Black
        Public Property BorderWidth As Integer = 1
        Public Property Location As Point
        Public Property Size As Size
    End Class

    Public Class ShapeContainer
        Inherits Control
        Public ReadOnly Property Shapes As New List(Of Shape)

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each Item As RectangleShape In Shapes.OfType(Of RectangleShape)()
                Using Border As New Pen(Item.BorderColor, Item.BorderWidth)
                    e.Graphics.DrawRectangle(Border, New Rectangle(Item.Location, Item.Size))
                End Using
            Next
        End Sub
    End Class
End Namespace

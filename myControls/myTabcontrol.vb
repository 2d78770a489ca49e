Imports System.Drawing.Drawing2D

''' <summary>
''' A TabControl that draws its own tabs: Image01 beside the first caption, Image02 beside the
''' second and so on, a blend behind each tab, and a border around the selected tab and its page.
''' </summary>
Public Class myTabcontrol
    Inherits TabControl

    ''' <summary>
    ''' Image01 to Image11 are matched to tabs by position in OnDrawItem. A tab at index 11 or
    ''' higher, or one whose image is Nothing, is drawn with text only.
    ''' </summary>
    Public Property Image01 As Image
    Public Property Image02 As Image
    Public Property Image03 As Image
    Public Property Image04 As Image
    Public Property Image05 As Image
    Public Property Image06 As Image
    Public Property Image07 As Image
    Public Property Image08 As Image
    Public Property Image09 As Image
    Public Property Image10 As Image
    Public Property Image11 As Image
    ''' <summary>
    ''' This is the gradient angle in degrees passed to LinearGradientBrush. At 0 the blend runs
    ''' from the first colour on the left to the second on the right.
    ''' </summary>
    Public Property ItemBlendangle As Single
    ''' <summary>
    ''' Unselected tabs blend from ItemBlendColour2 to ItemBlendColour3. The selected tab uses the
    ''' SelectedItemBlendColour1 and SelectedItemBlendColour2 pair instead.
    ''' </summary>
    Public Property ItemBlendColour2 As Color = SystemColors.Control
    Public Property ItemBlendColour3 As Color = SystemColors.Control
    Public Property ItemBrush As Color = Color.DimGray
    Public Property ItemFont As Font = New Font("Segoe UI", 8.25!)
    Public Property ItemsBackColor As Color = Color.White
    Public Property SelectedItemBlendColour1 As Color = SystemColors.ButtonFace
    Public Property SelectedItemBlendColour2 As Color = SystemColors.ButtonHighlight
    Public Property SelectedItemBorderColour As Color = Color.DimGray
    Public Property SelectedItemBrush As Color = Color.Black
    Public Property SelectedItemFont As Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
    Public Property TabPageBorderColor As Color = Color.DimGray

    Public Sub New()
        ' OwnerDrawFixed makes every tab the same size and routes each tab's painting through
        ' OnDrawItem.
        DrawMode = TabDrawMode.OwnerDrawFixed
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        ' The whole control is repainted so that the tab that lost the selection drops its bold
        ' font and border, and the new one gains them.
        Invalidate()
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        Dim g As Graphics = e.Graphics
        Dim bounds As Rectangle = GetTabRect(e.Index)
        Dim selected As Boolean = e.Index = SelectedIndex
        Dim images As Image() = {Image01, Image02, Image03, Image04, Image05, Image06, Image07, Image08, Image09, Image10, Image11}

        ' The strip below the last tab is filled with the items' back colour.
        If e.Index = TabCount - 1 Then
            ' The strip is filled only when the last tab paints. For a last tab with Right 200 and
            ' Bottom 24 on a control 300 high, it covers (0, 24, 202, 276).
            Using strip As New SolidBrush(ItemsBackColor)
                g.FillRectangle(strip, New Rectangle(0, bounds.Bottom, bounds.Right + 2, Height - bounds.Bottom))
            End Using
        End If
        ' The selected flag picks which colour pair fills the tab.
        Using blend As New LinearGradientBrush(bounds, If(selected, SelectedItemBlendColour1, ItemBlendColour2),
                                               If(selected, SelectedItemBlendColour2, ItemBlendColour3), ItemBlendangle)
            g.FillRectangle(blend, bounds)
        End Using

        Dim textLeft As Integer = bounds.X + 6
        If e.Index < images.Length AndAlso images(e.Index) IsNot Nothing Then
            ' The icon side is capped at 32 and kept 8 px below the tab height. A 24 px tab gives
            ' a side of 16, drawn 4 px down, and the text then starts at X + 28.
            Dim side As Integer = Math.Min(32, bounds.Height - 8)
            g.DrawImage(images(e.Index), textLeft, bounds.Y + (bounds.Height - side) \ 2, side, side)
            textLeft += side + 6
        End If
        ' With WordBreak, a caption too wide for the space right of the icon wraps inside the tab
        ' instead of running past it.
        TextRenderer.DrawText(g, TabPages(e.Index).Text, If(selected, SelectedItemFont, ItemFont),
                              New Rectangle(textLeft, bounds.Y, bounds.Right - textLeft, bounds.Height),
                              If(selected, SelectedItemBrush, ItemBrush), TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)

        If selected Then
            Using border As New Pen(SelectedItemBorderColour)
                ' DrawRectangle paints one pixel past the given width and height, so subtracting 1
                ' keeps the outline inside the tab.
                g.DrawRectangle(border, bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1)
            End Using
            Using border As New Pen(TabPageBorderColor)
                Dim page As Rectangle = DisplayRectangle
                ' The border sits 2 px outside the page on every side. For a page at X 4 and width
                ' 100, it is drawn at columns 2 and 105.
                g.DrawRectangle(border, page.X - 2, page.Y - 2, page.Width + 3, page.Height + 3)
            End Using
        End If
    End Sub
End Class

' Applies a dark or light theme to the tool strips, group boxes and path labels of the burning
' tool. WorkspaceStripRenderer passes a WorkspaceColorTable built with the same flag to its base
' class, so the buttons it fills itself and the items left to the base renderer use matching
' colours. The flag is fixed at construction, so changing theme means assigning a new renderer.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Stores the four edges as separate integers, so Right and Bottom are kept directly rather
    ''' than worked out from a width and height.
    ''' </summary>
    Private Structure SizingBounds
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
End Class
''' <summary>
''' Paints ToolStripButton backgrounds and the text of every item itself; all other drawing is left
''' to the professional renderer and its colour table.
''' </summary>
Friend Class WorkspaceStripRenderer
    Inherits ToolStripProfessionalRenderer

    Private ReadOnly dark As Boolean

    ''' <summary>
    ''' RoundedEdges set to False keeps the strip corners square, matching the flat fills below.
    ''' </summary>
    Public Sub New(darkTheme As Boolean)
        MyBase.New(New WorkspaceColorTable(darkTheme))
        dark = darkTheme
        RoundedEdges = False
    End Sub

    Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
        ' Only plain ToolStripButton items get a custom fill; drop-down and split buttons go to
        ' the base renderer, which reads WorkspaceColorTable.
        Dim button = TryCast(e.Item, ToolStripButton)
        If button Is Nothing Then
            MyBase.OnRenderButtonBackground(e)
            Return
        End If

        ' The states are tested in rising priority, and each later match overwrites the fill. A
        ' checked button under the mouse shows the hover colour, and a pressed button shows the
        ' pressed colour over both. The surface, hover and checked colours equal the table's
        ' surface, hover and selected values; the pressed colour is used only here.
        Dim fillColor = If(dark, Color.FromArgb(30, 34, 40), Color.White)
        If button.Checked Then fillColor = If(dark, Color.FromArgb(44, 68, 102), Color.FromArgb(220, 234, 253))
        If button.Selected Then fillColor = If(dark, Color.FromArgb(47, 59, 77), Color.FromArgb(235, 242, 251))
        If button.Pressed Then fillColor = If(dark, Color.FromArgb(56, 78, 108), Color.FromArgb(204, 223, 249))

        Using brush As New SolidBrush(fillColor)
            e.Graphics.FillRectangle(brush, New Rectangle(Point.Empty, button.Size))
        End Using

        ' The 3-pixel accent bar on the left edge is drawn only on a strip named exactly
        ' WorkspaceActivityBar; on other strips a checked button is shown by its fill alone.
        If button.Checked AndAlso e.ToolStrip.Name = "WorkspaceActivityBar" Then
            Using indicator As New SolidBrush(If(dark, Color.FromArgb(133, 181, 255), Color.FromArgb(37, 99, 180)))
                e.Graphics.FillRectangle(indicator, 0, 0, 3, button.Height)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        ' Overrides the colour each item asked for, so an item's own ForeColor has no effect under
        ' this renderer; disabled items get a muted grey.
        e.TextColor = If(
            e.Item.Enabled,
            If(dark, Color.FromArgb(222, 228, 238), Color.FromArgb(40, 51, 68)),
            If(dark, Color.FromArgb(139, 151, 168), Color.FromArgb(136, 146, 159)))
        MyBase.OnRenderItemText(e)
    End Sub
End Class
''' <summary>
''' Maps every overridden professional colour onto four palette values, so every gradient becomes a
''' flat fill: surface for backgrounds and margins, hover for selected items, selected for checked
''' and pressed items, and border for outlines.
''' </summary>
Friend Class WorkspaceColorTable
    Inherits ProfessionalColorTable

    Private ReadOnly surface As Color
    Private ReadOnly hover As Color
    Private ReadOnly selected As Color
    Private ReadOnly border As Color

    Public Sub New(dark As Boolean)
        surface = If(dark, Color.FromArgb(30, 34, 40), Color.White)
        hover = If(dark, Color.FromArgb(47, 59, 77), Color.FromArgb(235, 242, 251))
        selected = If(dark, Color.FromArgb(44, 68, 102), Color.FromArgb(220, 234, 253))
        border = If(dark, Color.FromArgb(65, 75, 91), Color.FromArgb(211, 219, 229))
        ' If UseSystemColors were left on, the base table could use system colours in place of
        ' these overrides.
        UseSystemColors = False
    End Sub

    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
        Get
            Return surface
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientBegin As Color
        Get
            Return surface
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd As Color
        Get
            Return surface
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientBegin As Color
        Get
            Return surface
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientMiddle As Color
        Get
            Return surface
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientEnd As Color
        Get
            Return surface
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return hover
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
        Get
            Return hover
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
        Get
            Return hover
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientBegin As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientMiddle As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientEnd As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientBegin As Color
        Get
            Return hover
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientMiddle As Color
        Get
            Return hover
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientEnd As Color
        Get
            Return hover
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientBegin As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientMiddle As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientEnd As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property CheckBackground As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property CheckSelectedBackground As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property CheckPressedBackground As Color
        Get
            Return selected
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return surface
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return surface
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return surface
        End Get
    End Property

    Public Overrides ReadOnly Property MenuBorder As Color
        Get
            Return border
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripBorder As Color
        Get
            Return border
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return border
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedBorder As Color
        Get
            Return border
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedHighlightBorder As Color
        Get
            Return border
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            Return border
        End Get
    End Property

    ''' <summary>
    ''' The light half of a separator matches the background, so only the dark line in the border
    ''' colour shows.
    ''' </summary>
    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return surface
        End Get
    End Property
End Class
''' <summary>
''' Replaces the whole paint of the group box and does not call the base OnPaint, so no frame line
''' is drawn; only the cleared background and the caption appear.
''' </summary>
Public Class WorkspaceGroupBox
    Inherits GroupBox

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        ' The caption band starts at Padding.Left and is Font.Height + 4 pixels tall. Its width is
        ' clamped at zero: for example, Width 10 with 6 pixels of padding on each side gives -2,
        ' which becomes 0.
        TextRenderer.DrawText(
            e.Graphics,
            Text,
            Font,
            New Rectangle(Padding.Left, 0, Math.Max(0, Width - Padding.Horizontal), Font.Height + 4),
            ForeColor,
            TextFormatFlags.VerticalCenter)
    End Sub
End Class
''' <summary>
''' Draws its text on one line; when a path is too long, the middle is replaced with an ellipsis so
''' the start and the final part of the path stay visible.
''' </summary>
Public Class FirmwarePathLabel
    Inherits Label

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' NoPrefix shows an ampersand in a path as itself rather than as a mnemonic marker. The
        ' whole ClientRectangle is used, so Padding is ignored.
        TextRenderer.DrawText(
            e.Graphics,
            Text,
            Font,
            ClientRectangle,
            ForeColor,
            TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or
            TextFormatFlags.PathEllipsis Or TextFormatFlags.NoPrefix)
    End Sub
End Class

' Holds the dark colour palette, a font helper and factory functions that build consistently
' styled labels, buttons, text boxes and grid layouts, plus a combo box that paints its own items
' and drop-down arrow. Every factory sizes its text through UiFont, so changing the conversion
' there resizes all controls. The Make functions return controls docked to fill their cell with
' zero margins or with right-hand gaps, ready to be placed in a MakeGrid layout. DrawText serves
' code that paints directly on a Graphics surface.
Imports System.Drawing.Drawing2D

Friend Module Theme
    Public Const AppTitle As String = "WELDENOR MINI AI LAB"

    Public ReadOnly Background As Color = Color.FromArgb(40, 40, 43)
    Public ReadOnly Surface As Color = Color.FromArgb(31, 33, 38)
    Public ReadOnly Field As Color = Color.FromArgb(49, 52, 59)
    Public ReadOnly Line As Color = Color.FromArgb(64, 69, 78)
    Public ReadOnly Ink As Color = Color.FromArgb(235, 242, 247)
    Public ReadOnly Muted As Color = Color.FromArgb(151, 164, 181)
    Public ReadOnly Cyan As Color = Color.FromArgb(88, 221, 231)
    Public ReadOnly Orange As Color = Color.FromArgb(246, 153, 107)
    Public ReadOnly Violet As Color = Color.FromArgb(175, 154, 246)
    Public ReadOnly Green As Color = Color.FromArgb(126, 224, 182)

    Public Function UiFont(points As Single, Optional bold As Boolean = False) As Font
        ' Fonts are specified in points, but modern Windows draws controls in
        ' pixels. Four-thirds conversion keeps point-size and pixel-size controls
        ' visually aligned.
        Return New Font("Segoe UI", points * 4 / 3, If(bold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Pixel)
    End Function

    ''' <summary>
    ''' The index wraps around the eight-colour palette, so index 10 gives 10 Mod 8 = 2, which is
    ''' Orange; callers should pass zero or more.
    ''' </summary>
    Public Function OutputColor(index As Integer) As Color
        Dim palette() As Color = {Cyan, Violet, Orange, Green, Color.FromArgb(244, 197, 99), Color.FromArgb(235, 141, 187), Color.FromArgb(132, 181, 248), Color.FromArgb(175, 192, 202)}
        Return palette(index Mod palette.Length)
    End Function

    Public Sub DrawText(g As Graphics, text As String, size As Single, color As Color, bounds As RectangleF, Optional bold As Boolean = False, Optional alignment As StringAlignment = StringAlignment.Near)
        ' Text is centred vertically, kept on one line and cut with an ellipsis when it overflows
        ' bounds, while alignment sets only the horizontal placement; the font, brush and format
        ' are disposed after each call.
        Using fnt = UiFont(size, bold), brush As New SolidBrush(color), layout As New StringFormat()
            layout.Alignment = alignment
            layout.LineAlignment = StringAlignment.Center
            layout.Trimming = StringTrimming.EllipsisCharacter
            layout.FormatFlags = StringFormatFlags.NoWrap
            g.DrawString(text, fnt, brush, bounds, layout)
        End Using
    End Sub

    ''' <summary>
    ''' The default Nothing is an empty Color, which the IsEmpty check replaces with Muted, so
    ''' passing Color.Empty also gives the muted colour.
    ''' </summary>
    Public Function MakeLabel(text As String, Optional size As Single = 9, Optional color As Color = Nothing) As Label
        Return New Label() With {
            .Text = text,
            .ForeColor = If(color.IsEmpty, Muted, color),
            .Font = UiFont(size),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Margin = New Padding(0)
        }
    End Function

    ''' <summary>
    ''' The accent flag swaps the scheme: accent buttons are cyan with Surface text, while others
    ''' use Field with Ink text, and the hover and pressed shades below follow the same choice.
    ''' </summary>
    Public Function MakeButton(text As String, Optional accent As Boolean = False) As Button
        Dim result As New Button() With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .BackColor = If(accent, Cyan, Field),
            .ForeColor = If(accent, Surface, Ink),
            .FlatStyle = FlatStyle.Flat,
            .Font = UiFont(9, True),
            .Cursor = Cursors.Hand,
            .Margin = New Padding(0, 0, 8, 0),
            .UseVisualStyleBackColor = False
        }
        ' With the border removed, the flat button shows only its fill and the hover and pressed
        ' colours.
        result.FlatAppearance.BorderSize = 0
        result.FlatAppearance.MouseOverBackColor = If(accent, Color.FromArgb(132, 240, 244), Color.FromArgb(64, 70, 80))
        result.FlatAppearance.MouseDownBackColor = If(accent, Color.FromArgb(53, 175, 188), Color.FromArgb(76, 83, 94))
        Return result
    End Function

    Public Function MakeTextBox(value As String, accessibleName As String) As TextBox
        Return New TextBox() With {
            .Text = value,
            .AccessibleName = accessibleName,
            .BackColor = Field,
            .ForeColor = Ink,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = UiFont(11),
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 3, 8, 0),
            .MaxLength = 64
        }
    End Function

    ''' <summary>
    ''' Column values become percentage widths and row values become fixed pixel heights, so columns
    ''' {70, 30} and rows {40, 120} give two columns at 70% and 30% and rows 40 and 120 pixels tall.
    ''' </summary>
    Public Function MakeGrid(columns As Single(), rows As Single()) As TableLayoutPanel
        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0), .Padding = New Padding(0), .ColumnCount = columns.Length, .RowCount = rows.Length, .BackColor = Color.Transparent}
        For Each columnWidth As Single In columns
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, columnWidth))
        Next
        For Each rowHeight As Single In rows
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, rowHeight))
        Next
        Return grid
    End Function
End Module

Friend NotInheritable Class DarkComboBox
    Inherits ComboBox

    Public Sub New()
        ' Owner drawing sends each list item through OnDrawItem at the fixed 22-pixel height.
        DrawMode = DrawMode.OwnerDrawFixed
        ItemHeight = 22
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        ' The highlighted item gets the Line colour and every other item gets Field.
        Using brush As New SolidBrush(If((e.State And DrawItemState.Selected) <> 0, Theme.Line, Theme.Field))
            e.Graphics.FillRectangle(brush, e.Bounds)
        End Using
        ' An index of -1 means there is no item to draw, so the control's own Text is shown
        ' instead.
        Dim itemText As String = If(e.Index >= 0, Items(e.Index).ToString(), Text)
        Using brush As New SolidBrush(Theme.Ink)
            e.Graphics.DrawString(itemText, Font, brush, e.Bounds.Left + 4, e.Bounds.Top + 2)
        End Using
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        ' &HF is the Win32 WM_PAINT message, so the arrow is repainted after each normal paint and
        ' is never drawn before a window handle exists.
        If m.Msg <> &HF OrElse Not IsHandleCreated Then Return
        Using g = Graphics.FromHwnd(Handle), fill As New SolidBrush(Theme.Field), arrowPen As New Pen(Theme.Muted, 1.4F)
            ' This covers a 22-pixel strip at the right edge, inset by one pixel, and draws a
            ' chevron on it; at Height 30, y is 15 and the points are (x+7,13), (x+11,17) and
            ' (x+15,13).
            Dim x As Integer = Width - 22
            g.FillRectangle(fill, x, 1, 21, Height - 2)
            Dim y As Single = Height / 2.0F
            g.DrawLines(arrowPen, New PointF() {New PointF(x + 7, y - 2), New PointF(x + 11, y + 2), New PointF(x + 15, y - 2)})
        End Using
    End Sub
End Class

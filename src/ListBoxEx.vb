' A list box that looks see-through: it copies the parent's pixels under its client area into a
' bitmap, paints that bitmap as its background and draws each visible item over it, filling only
' the selected row with a solid color. The copy is taken again when the list moves, resizes, gets
' a handle or a new parent, changes background image or is refreshed, and on erase-background
' messages in the designer. OnPaint walks the visible rows and calls OnDrawItem for each, and
' unselected rows reuse slices of the same bitmap, so a capture must exist before the first paint.
Imports System.ComponentModel       ' You need to import this namespace too

Public Class ListBoxEx
    Inherits ListBox

#Region "Member Variables"
    ''' <summary>
    ''' The parent's pixels under the client area, the same size as that area, so a client rectangle
    ''' maps straight onto it.
    ''' </summary>
    Private memBmp As Bitmap
    Private hdcmemBmp As IntPtr
    ''' <summary>
    ''' While set, OnPaint draws nothing and erase-background messages take no new capture.
    ''' </summary>
    Private paintflag As Boolean = False

    Private m_SelFontColor As Color = Color.White
    Private m_SelColor As Color = Color.Blue
#End Region

#Region "Member Methods"
    ' Default constructor 
    Public Sub New()
        MyBase.New()
        ' UserPaint routes all drawing through OnPaint; OwnerDrawFixed makes the base list also
        ' call OnDrawItem with one fixed row height.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer Or ControlStyles.UserPaint, True)
        Me.ScrollAlwaysVisible = False
        Me.DrawMode = DrawMode.OwnerDrawFixed
        Me.IntegralHeight = True
        Me.SelectionMode = Windows.Forms.SelectionMode.One
        Me.ItemHeight = 16
    End Sub 'New

    ' Basic DrawItem override 
    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
        ' Index is negative when there is no item to draw, for example in an empty list.
        If e.Index < 0 Then Exit Sub

        ' With single selection, comparing against SelectedIndex is enough to find the highlighted
        ' row.
        If Me.SelectedIndex.Equals(e.Index) Then
            Using back As New SolidBrush(Me.m_SelColor), fore As New SolidBrush(m_SelFontColor)
                e.Graphics.FillRectangle(back, e.Bounds)
                e.Graphics.DrawString(Me.Items.Item(e.Index).ToString, e.Font, fore, e.Bounds.Left, e.Bounds.Top)
            End Using
        Else
            ' Source and destination are the same rectangle because the bitmap lines up pixel for
            ' pixel with the client area.
            e.Graphics.DrawImage(Me.memBmp, e.Bounds, e.Bounds, GraphicsUnit.Pixel)
            Using fore As New SolidBrush(Me.ForeColor)
                e.Graphics.DrawString(Me.Items.Item(e.Index).ToString, e.Font, fore, e.Bounds.Left, e.Bounds.Top)
            End Using
        End If
    End Sub 'OnDrawItem

    ' Paint override 
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If Me.paintflag Then Exit Sub

        MyBase.OnPaint(e)

        e.Graphics.DrawImage(Me.memBmp, Me.ClientRectangle)

        Dim rec As New Rectangle
        rec.Y = 0
        rec.X = 0
        rec.Height = MyBase.ItemHeight
        rec.Width = Me.Width
        Dim i As Integer = MyBase.TopIndex
        ' Example: rows 16 high, list 100 high, TopIndex 3 draws items 3 to 9 at tops 0 to 96,
        ' then stops at top 112.
        While ((i < MyBase.Items.Count) And (rec.Top <= Me.Height))
            ' The Checked state has no effect, since OnDrawItem decides the highlight from
            ' SelectedIndex alone.
            Me.OnDrawItem(New DrawItemEventArgs(e.Graphics, Font, rec, i, DrawItemState.Checked))
            rec.Offset(0, GetItemHeight(i))
            i += 1

        End While
    End Sub 'OnPaint

    Private Sub GetBackground()
        '・メモリキャンバスを作成
        ' A list that is not shown is left as it is, so one the program hid stays hidden.
        Dim shown As Boolean = Me.Visible
        ' Hidden during the copy so the pixels taken come from the parent rather than from this
        ' list.
        If shown Then Me.Visible = False

        Dim pt As Point = Me.PointToScreen(Me.ClientRectangle.Location)
        Dim rct As New Rectangle(pt, Me.ClientRectangle.Size)
        ' Client area in parent coordinates: a client origin at screen (300,200) over a parent
        ' client origin at (250,150) gives a source of (50,50).
        Dim rect As Rectangle = Me.Parent.RectangleToClient(rct)

        If Me.memBmp Is Nothing = False Then Me.memBmp.Dispose()
        ' A zero width or height here makes the Bitmap constructor throw.
        Me.memBmp = New Bitmap(rect.Width, rect.Height)
        Dim g As Graphics = Graphics.FromImage(Me.memBmp)
        ' The device context stays valid only until ReleaseHdc, which must come before the
        ' Graphics is disposed.
        Me.hdcmemBmp = g.GetHdc

        Dim dc As IntPtr = API.GetDC(Me.Parent.Handle)
        API.BitBlt(Me.hdcmemBmp, 0, 0, rect.Width, rect.Height, dc, rect.X, rect.Y, _
                TernaryRasterOperations.SRCCOPY)
        API.ReleaseDC(Me.Parent.Handle, dc)
        g.ReleaseHdc(Me.hdcmemBmp)
        g.Dispose()
        If shown Then Me.Visible = True
    End Sub 'GetBackground

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        If Parent Is Nothing = False Then
            ' The parent is shown first so there are pixels on it to copy.
            Parent.Show()
            Me.GetBackground()
        End If
    End Sub 'OnResize

    Protected Overrides Sub OnMove(ByVal e As EventArgs)
        MyBase.OnMove(e)
        If Parent Is Nothing = False Then
            Parent.Show()
            Me.GetBackground()
        End If
    End Sub 'OnMove

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        If Parent Is Nothing = False Then Me.GetBackground()
    End Sub 'OnHandleCreated

    ' A list whose window was made before it had this parent captures the new parent here.
    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
        ' Both checks are needed because the capture reads the parent and converts points through
        ' this list's window.
        If Parent Is Nothing = False And IsHandleCreated Then Me.GetBackground()
    End Sub 'OnParentChanged

    Protected Overrides Sub OnBackgroundImageChanged(ByVal e As EventArgs)
        MyBase.OnBackgroundImageChanged(e)
        Me.Refresh()
    End Sub

    Public Overrides Sub Refresh()
        ' The capture is taken again before the base repaint, so that repaint uses the current
        ' background.
        Me.GetBackground()
        MyBase.Refresh()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case CType(m.Msg, WM)
            Case WM.VSCROLL, WM.KEYDOWN, WM.KEYUP, WM.LBUTTONDOWN, WM.LBUTTONUP
                ' Scrolling, keys and clicks can move the selection or rows, so the whole client
                ' area is repainted, not just the changed rows.
                MyBase.Invalidate(Me.ClientRectangle)
                MyBase.WndProc(m)
            Case WM.ERASEBKGND
                ' WM_ERASEBKGND を処理しないと背景が描かれなかった
                If Me.DesignMode = True AndAlso Me.paintflag = False Then
                    ' The flag blocks painting and nested captures while the list is hidden and
                    ' shown during the copy.
                    Me.paintflag = True
                    GetBackground()
                    Me.paintflag = False
                End If
                MyBase.WndProc(m)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

#End Region

#Region "Members"
    ''' <summary>
    ''' Windows message numbers; WndProc acts on only six of them.
    ''' </summary>
    Private Enum WM
        NULL = 0
        CREATE = 1
        DESTROY = 2
        MOVE = 3
        SIZE = 5
        ACTIVATE = 6
        ACTIVATEAPP = 28
        ERASEBKGND = 20
        WINDOWPOSCHANGING = 70
        WINDOWPOSCHANGED = 71
        HSCROLL = 276
        VSCROLL = 277
        MOUSEFIRST = 512
        MOUSEMOVE = 512
        LBUTTONDOWN = 513
        LBUTTONUP = 514
        LBUTTONDBLCLK = 515
        RBUTTONDOWN = 516
        RBUTTONUP = 517
        RBUTTONDBLCLK = 518
        MBUTTONDOWN = 519
        MBUTTONUP = 520
        MBUTTONDBLCLK = 521
        MOUSEHOVER = 673
        MOUSEWHEEL = 522
        MOUSELEAVE = 675
        KEYFIRST = 256
        KEYDOWN = 256
        KEYUP = 257
        SYSKEYDOWN = 260
        SYSKEYUP = 261
        KEYLAST = 264
        HOTKEY = 786
        NCCREATE = 129
        NCDESTROY = 130
        NCCALCSIZE = 131
        NCHITTEST = 132
        NCPAINT = 133
        NCACTIVATE = 134
        GETDLGCODE = 135
        SYNCPAINT = 136
        NCMOUSEMOVE = 160
        NCLBUTTONDOWN = 161
        NCLBUTTONUP = 162
        NCLBUTTONDBLCLK = 163
        NCRBUTTONDOWN = 164
        NCRBUTTONUP = 165
        NCRBUTTONDBLCLK = 166
        NCMBUTTONDOWN = 167
        NCMBUTTONUP = 168
        NCMBUTTONDBLCLK = 169
    End Enum
#End Region

#Region "Properties"
    Public Property SelFontColor() As Color
        Get
            Return Me.m_SelFontColor
        End Get
        Set(ByVal value As Color)
            ' Neither setter repaints; a new color shows on the next paint.
            Me.m_SelFontColor = value
        End Set
    End Property

    <DefaultValue(GetType(Color), Nothing)> _
    Public Property SelColor() As Color
        Get
            Return Me.m_SelColor
        End Get
        Set(ByVal value As Color)
            Me.m_SelColor = value
        End Set
    End Property
#End Region

End Class

' Draws a vertical magnification slider: lens labels are stacked from the bottom of the control
' upward, and a button sits on a label or in the gap above it. UpdateBackground lays the labels
' out into BackBMP, which becomes the BackgroundImage, and stores each label's rectangle and the
' gap size. SetButton, LabelHit and FindNextLabel all read that layout, so the setters and
' OnResize rebuild it before placing the button. The Paint handler draws the button on top. While
' dragging, the button's height inside a gap maps to a zoom between 110 and that lens's step,
' snapping onto a label means zoom 100, and releasing over another label commits a lens change.
Imports System.Drawing
Imports System.ComponentModel


<Designer(GetType(MagSliderControlDesigner))> _
Public Class MagSlider
    ''' <summary>
    ''' From the mouse handlers, zoom is 100 when the button sits on a label, otherwise a multiple
    ''' of ten from 110 up to the lens's step.
    ''' </summary>
    Public Event ChangeZoom(ByVal zoom As Integer)
    ''' <summary>
    ''' Lens numbers are 1-based positions in magLabels, with 1 the bottom label.
    ''' </summary>
    Public Event ChangeLens(ByVal lens As Integer)
    Public Event IsInUse(ByVal use As Boolean)

    ''' <summary>
    ''' Entry 0 is the bottom label; rect and centerY are filled in by UpdateBackground.
    ''' </summary>
    Friend magLabels() As structLabels
    ''' <summary>
    ''' Top zoom for the gap above each label; SetZoomSteps always makes six entries, each in
    ''' 100..1000.
    ''' </summary>
    Friend magZoom() As Integer
    ''' <summary>
    ''' With autosize set, UpdateBackground derives the button height from the label font and its
    ''' width from the control width.
    ''' </summary>
    Friend Structure structButton
        Dim rect As Rectangle
        Friend autosize As Boolean
        Dim offset As Integer
    End Structure

    Friend magButton As structButton
    ''' <summary>
    ''' Bitmap0 keeps a copy of the assigned image; Bitmap1 is what Paint draws, the same image with
    ''' the keyhole area made transparent when a keyhole size is set.
    ''' </summary>
    Friend m_ButtonBitmap0 As Bitmap
    Friend m_ButtonBitmap1 As Bitmap
    Friend Structure structLabels
        Dim rect As Rectangle
        Dim txt As String
        ''' <summary>
        ''' Vertical midpoint of the label rect; the button is centred on it when snapped.
        ''' </summary>
        Dim centerY As Integer
    End Structure
    ''' <summary>
    ''' Where the press grabbed the button, X from its left edge and Y from its vertical middle, so
    ''' a drag moves it without a jump.
    ''' </summary>
    Friend MouseOffset As PointF
    Friend MDown, MUp As Point
    ''' <summary>
    ''' Pixel gap between neighbouring label rects, computed in UpdateBackground and used as the
    ''' button's travel range for zoom.
    ''' </summary>
    Friend space As Integer
    Friend m_InUse As Boolean

    Friend m_BorderWidth As Integer = 0
    Friend m_ButtonTransparency As Integer = 50
    Friend m_ButtonColor As Color = Color.White
    Friend m_ButtonCorner As Integer = 0
    Friend m_ButtonSize As Size
    Friend m_ButtonKeyhole As Size
    Friend m_LabelFont As Font = New Font("Arial", 14, FontStyle.Regular)
    Friend m_LabelColor As Color = Color.Black
    Friend m_HighlightColor As Color = Color.Red
    ''' <summary>
    ''' Lens 1 with zoom 100 means the button rests on the bottom label.
    ''' </summary>
    Friend m_CurrentLens As Integer = 1
    Friend m_CurrentZoom As Integer = 100

    ''' <summary>
    ''' m_BackGroundBitmap is the user's image; BackBMP is the rendered result with labels and
    ''' border drawn onto it.
    ''' </summary>
    Friend m_BackGroundBitmap As Bitmap
    Friend BackBMP As Bitmap

    ''' <summary>
    ''' Lens under the button during a drag; it only becomes the current lens in MouseUp.
    ''' </summary>
    Friend newLens As Integer

    ''' <summary>
    ''' Pixel margins around each label within which the button snaps to it; together they shrink
    ''' the usable gap from space to space - 10.
    ''' </summary>
    Dim upperSnap As Integer = 5
    Dim lowerSnap As Integer = 5
    ''' <summary>
    ''' True while the button is locked onto a label, so further moves inside that label's margin do
    ''' not redo the snap.
    ''' </summary>
    Dim snap As Boolean
    ''' <summary>
    ''' Zoom last computed from the mouse position.
    ''' </summary>
    Dim tmpZoom As Integer

    ''' <summary>
    ''' Double buffering lets the background image and the button drawn over it repaint without
    ''' flicker.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer, True)
        magButton.autosize = True
        ' The empty sixth string leaves five labels. Labels come first because UpdateBackground,
        ' called by both setup methods, exits while magLabels is Nothing.
        SetLabels("2x", "4x", "10x", "20x", "40x", "")
        ' The final 0 is outside 100..1000, so it is stored as 100.
        SetZoomSteps(200, 250, 200, 200, 200, 0)
    End Sub
    ' Version Property
    Public ReadOnly Property Version() As System.Version
        Get
            ' Version of the assembly that contains the control's runtime type.
            Return Reflection.Assembly.GetAssembly(Me.GetType).GetName.Version
        End Get
    End Property

    ''' <summary>
    ''' Size of the transparent hole punched into the centre of the button bitmap; applied only when
    ''' both dimensions are positive and a bitmap is already set, otherwise the ButtonBitmap setter
    ''' applies it later.
    ''' </summary>
    Public Property ButtonKeyhole() As Size
        Get
            Return m_ButtonKeyhole
        End Get
        Set(ByVal Value As Size)
            m_ButtonKeyhole = Value
            If m_ButtonKeyhole.Width > 0 And m_ButtonKeyhole.Height > 0 Then
                If Not m_ButtonBitmap0 Is Nothing Then SetKeyhole(m_ButtonBitmap0, m_ButtonBitmap1, m_ButtonKeyhole)
            End If
        End Set
    End Property
    ''' <summary>
    ''' A size with both dimensions positive fixes the button and turns autosize off; anything else
    ''' turns autosize on, so UpdateBackground recomputes the size and m_ButtonSize receives the
    ''' computed value.
    ''' </summary>
    Public Property ButtonSize() As Size
        Get
            Return magButton.rect.Size
        End Get
        Set(ByVal Value As Size)
            If (Value.Width > 0) And (Value.Height > 0) Then
                magButton.autosize = False
                magButton.rect.Size = Value
            Else : magButton.autosize = True
            End If
            UpdateBackground()
            m_ButtonSize = magButton.rect.Size
        End Set
    End Property
    ''' <summary>
    ''' Two clones are stored so the keyhole can be cut into the drawn copy while the original stays
    ''' intact; setting Nothing returns to the painted rounded button.
    ''' </summary>
    <DefaultValue(GetType(Image), Nothing)> _
        Public Property ButtonBitmap() As Image
        Get
            Return m_ButtonBitmap0
        End Get
        Set(ByVal Value As Image)
            If Not Value Is Nothing Then
                m_ButtonBitmap0 = CType(Value, Bitmap).Clone
                m_ButtonBitmap1 = CType(Value, Bitmap).Clone
                If m_ButtonKeyhole.Width > 0 And m_ButtonKeyhole.Height > 0 Then SetKeyhole(m_ButtonBitmap0, m_ButtonBitmap1, m_ButtonKeyhole)
            Else
                m_ButtonBitmap0 = Nothing
                m_ButtonBitmap1 = Nothing
                UpdateBackground()
                SetButton(m_CurrentLens, m_CurrentZoom)
            End If
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' The image is stretched to two pixels larger than the control; with Nothing the background is
    ''' a plain BackColor fill. UpdateBackground then rebuilds BackBMP and the button is placed
    ''' again.
    ''' </summary>
    <DefaultValue(GetType(Image), Nothing)> _
        Public Property BackgroundBitmap() As Image
        Get
            Return m_BackGroundBitmap
        End Get
        Set(ByVal Value As Image)
            Dim G As Graphics
            If Not Value Is Nothing Then
                m_BackGroundBitmap = CType(Value, Bitmap).Clone
                BackBMP = New Bitmap(m_BackGroundBitmap, Width + 2, Height + 2)
            Else
                m_BackGroundBitmap = Nothing
                BackBMP = New Bitmap(Width, Height)
                G = Graphics.FromImage(BackBMP)
                G.Clear(BackColor)
            End If
            UpdateBackground()
            SetButton(m_CurrentLens, m_CurrentZoom)
        End Set
    End Property
    ''' <summary>
    ''' The new colour only shows when there is no background image, since the image otherwise
    ''' covers the whole bitmap.
    ''' </summary>
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor

        End Get
        Set(ByVal Value As Color)
            Dim G As Graphics
            MyBase.BackColor = Value
            If m_BackGroundBitmap Is Nothing Then
                BackBMP = New Bitmap(Width, Height)
                G = Graphics.FromImage(BackBMP)
                G.Clear(BackColor)
            End If
            UpdateBackground()
            SetButton(m_CurrentLens, m_CurrentZoom)
        End Set
    End Property
    ''' <summary>
    ''' IsInUse fires on every assignment, even when the value is unchanged; a left press sets it
    ''' True.
    ''' </summary>
    Public Property InUse() As Boolean
        Get
            Return m_InUse
        End Get
        Set(ByVal Value As Boolean)
            m_InUse = Value
            RaiseEvent IsInUse(m_InUse)
        End Set
    End Property
    Public Property HighlightColor() As Color
        Get
            Return m_HighlightColor
        End Get
        Set(ByVal Value As Color)
            m_HighlightColor = Value
            UpdateBackground()
        End Set
    End Property
    Public Property LabelColor() As Color
        Get
            Return m_LabelColor
        End Get
        Set(ByVal Value As Color)
            m_LabelColor = Value
            UpdateBackground()
        End Set
    End Property
    ''' <summary>
    ''' Clamped to 0..10; 0 draws no border.
    ''' </summary>
    Public Property BorderWidth() As Integer
        Get
            Return m_BorderWidth
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then Value = 0
            If Value > 10 Then Value = 10
            m_BorderWidth = Value
            UpdateBackground()
        End Set
    End Property
    Public Property LabelFont() As Font
        Get
            Return m_LabelFont
        End Get
        Set(ByVal Value As Font)
            m_LabelFont = Value
            UpdateBackground()
        End Set
    End Property
    ''' <summary>
    ''' Negatives become 0; UpdateBackground further caps the radius at half the button height.
    ''' </summary>
    Public Property ButtonCorner() As Integer
        Get
            Return m_ButtonCorner
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then Value = 0
            m_ButtonCorner = Value
            UpdateBackground()

        End Set
    End Property
    ''' <summary>
    ''' Only a repaint is needed because the button is drawn in Paint, not into BackBMP.
    ''' </summary>
    Public Property ButtonColor() As Color
        Get
            Return m_ButtonColor
        End Get
        Set(ByVal Value As Color)
            m_ButtonColor = Value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Used as the alpha of the painted button, hence 0..255; out-of-range values show a message
    ''' and keep the old value. It has no effect while a button bitmap is set.
    ''' </summary>
    Public Property ButtonTransparency() As Integer
        Get
            Return m_ButtonTransparency
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Or Value > 255 Then
                MsgBox("Invalid value", MsgBoxStyle.Exclamation)
            Else
                m_ButtonTransparency = Value
                Invalidate()
            End If

        End Set
    End Property
    ''' <summary>
    ''' Always resets the stored zoom to 100 and marks the button as snapped. The lens changes, and
    ''' ChangeLens fires, only when EnableEvent is True and the value differs; with EnableEvent
    ''' False the lens is left as it was.
    ''' </summary>
    Public Property CurLens(Optional ByVal EnableEvent As Boolean = False) As Integer
        Get
            Return m_CurrentLens
        End Get
        Set(ByVal Value As Integer)
            m_CurrentZoom = 100
            If EnableEvent = True And CurrentLens <> Value Then
                CurrentLens = Value
                RaiseEvent ChangeLens(Value)
            End If
            snap = True
        End Set
    End Property
    ''' <summary>
    ''' Stores the zoom and moves the button through SetButton without range checks; ChangeZoom
    ''' fires only when EnableEvent is True.
    ''' </summary>
    Public Property CurZoom(Optional ByVal EnableEvent As Boolean = False) As Integer
        Get
            Return m_CurrentZoom
        End Get
        Set(ByVal Value As Integer)
            m_CurrentZoom = Value
            SetButton(m_CurrentLens, m_CurrentZoom)
            If EnableEvent = True Then RaiseEvent ChangeZoom(m_CurrentZoom)
        End Set
    End Property
    ''' <summary>
    ''' Values above the label count are clamped to the top label. The button is placed first, then
    ''' the background is redrawn so the highlight moves to the new lens.
    ''' </summary>
    Private Property CurrentLens() As Integer
        Get
            Return m_CurrentLens
        End Get
        Set(ByVal Value As Integer)
            If Value > magLabels.Length Then Value = magLabels.Length
            m_CurrentLens = Value 'set the current zoom level
            newLens = m_CurrentLens
            SetButton(m_CurrentLens, m_CurrentZoom)
            UpdateBackground()
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds BackBMP from scratch (background, every label with the current lens in
    ''' HighlightColor, and the border) and recomputes each label rect, the button's size and X
    ''' position, and space.
    ''' </summary>
    Private Sub UpdateBackground()
        Dim G As Graphics
        Dim cB As SolidBrush = New SolidBrush(Color.Empty)
        Dim index As Integer
        Dim newSize As SizeF
        Dim Ascent As Single
        ' Layout needs the labels, so calls made before SetLabels do nothing.
        If magLabels Is Nothing Then Exit Sub
        If m_BackGroundBitmap Is Nothing Then
            BackBMP = New Bitmap(Width, Height)
            G = Graphics.FromImage(BackBMP)
            G.Clear(Me.BackColor)
        Else
            BackBMP = New Bitmap(m_BackGroundBitmap, Width + 2, Height + 2)
            G = Graphics.FromImage(BackBMP)
        End If

        ' The first label's measured height is used for every label when spacing them.
        newSize = G.MeasureString(magLabels(0).txt, m_LabelFont) 'Measure Lengths of text strings

        ' Cell ascent and descent are converted from design units to pixels by scaling the font
        ' height by their share of the line spacing; their sum, the text height without line gap,
        ' becomes both the autosized button height and each label rect's height.
        Ascent = (m_LabelFont.GetHeight(G) * m_LabelFont.FontFamily.GetCellAscent(m_LabelFont.Style) / m_LabelFont.FontFamily.GetLineSpacing(m_LabelFont.Style))
        Dim Descent As Single = m_LabelFont.GetHeight(G) * m_LabelFont.FontFamily.GetCellDescent(m_LabelFont.Style) / m_LabelFont.FontFamily.GetLineSpacing(m_LabelFont.Style)
        If magButton.autosize Then
            magButton.rect.Height = Ascent + Descent
            ' The autosized button spans the control width less seven pixels.
            magButton.rect.Width = Width - 7
        End If
        magButton.rect.X = (Width - magButton.rect.Width) \ 2
        ' This overwrites m_ButtonCorner itself, so a larger radius set earlier is lost once the
        ' button is smaller.
        If m_ButtonCorner > magButton.rect.Height \ 2 Then m_ButtonCorner = magButton.rect.Height \ 2
        ' Equal share of the height per label, minus one label's height. Example: Height 302, five
        ' labels, text height 20 gives 300 \ 5 - 20 = 40.
        space = CInt((Me.Height - 2) \ (magLabels.Length) - newSize.Height)

        ' Labels are placed from the bottom up, index 1 lowest. Continuing the example, label 1
        ' gets Y 300 - 20 = 280, label 2 gets 300 - 80 = 220 and label 5 gets 300 - 260 = 40,
        ' leaving 40 pixels between one rect's top and the next rect's bottom.
        For index = 1 To magLabels.Length 'loop through the text values
            If index = m_CurrentLens Then
                cB.Color = m_HighlightColor
            Else
                cB.Color = m_LabelColor
            End If
            newSize = G.MeasureString(magLabels(index - 1).txt, m_LabelFont)
            With magLabels(index - 1)
                .rect.X = CInt((Width - newSize.Width) \ 2)
                .rect.Y = CInt((Height - 2 - (index * (newSize.Height + space) - space)))
                .rect.Height = Ascent + Descent
                .rect.Width = CInt(newSize.Width)
                .centerY = .rect.Y + .rect.Height \ 2
                G.DrawString(.txt, m_LabelFont, cB, .rect.X, .rect.Y)
            End With
        Next
        ' The rectangle is inset by half the pen width so the stroke, which is centred on the
        ' outline, stays inside the control.
        If m_BorderWidth > 0 Then
            Using borderPen As New Pen(m_LabelColor, m_BorderWidth)
                G.DrawRectangle(borderPen, _
                    New Rectangle(m_BorderWidth \ 2, m_BorderWidth \ 2, Width - m_BorderWidth, Height - m_BorderWidth))
            End Using
        End If
        G.Dispose()
        cB.Dispose()

        ' The framework paints this image behind the control's own drawing; Paint then draws the
        ' button over it. HighlightLabel and ResetLabel draw straight into the same bitmap.
        Me.BackgroundImage = BackBMP

    End Sub
    ''' <summary>
    ''' Walks from the top label down and returns the highest-numbered label whose top is at or
    ''' below pY, the label just beneath that point; 0 if pY lies below the bottom label's top. With
    ''' the layout above, pY 150 returns 3, whose top is 160.
    ''' </summary>
    Private Function FindNextLabel(ByVal pY As Integer) As Integer
        Dim index As Integer
        For index = magLabels.Length To 1 Step -1 'loop through the text values
            If magLabels(index - 1).rect.Y >= pY Then Return index
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Replaces all labels. The first is always kept; each later non-empty argument gets its own
    ''' fixed slot and the array grows to the last such slot. Zoom steps are not touched.
    ''' </summary>
    Public Sub SetLabels(ByVal s1 As String, Optional ByVal s2 As String = "", _
        Optional ByVal s3 As String = "", _
        Optional ByVal s4 As String = "", _
        Optional ByVal s5 As String = "", _
        Optional ByVal s6 As String = "")
        ReDim magLabels(0)
        magLabels(0).txt = s1
        If s2 <> "" Then
            ReDim Preserve magLabels(1)
            magLabels(1).txt = s2
        End If
        If s3 <> "" Then
            ReDim Preserve magLabels(2)
            magLabels(2).txt = s3
        End If
        If s4 <> "" Then
            ReDim Preserve magLabels(3)
            magLabels(3).txt = s4
        End If
        If s5 <> "" Then
            ReDim Preserve magLabels(4)
            magLabels(4).txt = s5
        End If
        If s6 <> "" Then
            ReDim Preserve magLabels(5)
            magLabels(5).txt = s6
        End If
        UpdateBackground()
    End Sub
    ''' <summary>
    ''' Each value outside 100..1000, including an omitted one (0), is stored as 100; the array
    ''' always has six entries whatever the label count.
    ''' </summary>
    Public Sub SetZoomSteps(ByVal z1 As Integer, _
                            Optional ByVal z2 As Integer = Nothing, _
                            Optional ByVal z3 As Integer = Nothing, _
                            Optional ByVal z4 As Integer = Nothing, _
                            Optional ByVal z5 As Integer = Nothing, _
                            Optional ByVal z6 As Integer = Nothing)
        ReDim magZoom(5)
        If z1 > 99 And z1 < 1001 Then
            magZoom(0) = z1
        Else
            magZoom(0) = 100
        End If
        If z2 > 99 And z2 < 1001 Then
            magZoom(1) = z2
        Else
            magZoom(1) = 100
        End If
        If z3 > 99 And z3 < 1001 Then
            magZoom(2) = z3
        Else
            magZoom(2) = 100
        End If
        If z4 > 99 And z4 < 1001 Then
            magZoom(3) = z4
        Else
            magZoom(3) = 100
        End If
        If z5 > 99 And z5 < 1001 Then
            magZoom(4) = z5
        Else
            magZoom(4) = 100
        End If
        If z6 > 99 And z6 < 1001 Then
            magZoom(5) = z6
        Else
            magZoom(5) = 100
        End If
        UpdateBackground()
    End Sub
    ''' <summary>
    ''' Label currently drawn in the hover colour, 0 for none.
    ''' </summary>
    Dim LastIndex As Integer
    ''' <summary>
    ''' Draws the hover highlight straight into BackBMP: every label except the current lens is
    ''' redrawn in the normal colour, then label i, if any, in HighlightColor. Index 0 clears the
    ''' hover.
    ''' </summary>
    Private Sub HighlightLabel(ByVal i As Integer)
        ' The current lens label counts as no label, so the one hovered before it is reset.
        If i = CurrentLens Then i = 0
        ' Skips the redraw while the pointer stays on the same label.
        If i = LastIndex Then Exit Sub
        Dim G As Graphics
        Dim cB As SolidBrush = New SolidBrush(Color.Empty)
        Dim index As Integer
        G = Graphics.FromImage(BackBMP)
        cB.Color = m_LabelColor
        For index = 1 To magLabels.Length
            If index <> CurrentLens Then
                G.DrawString(magLabels(index - 1).txt, m_LabelFont, cB, _
                    magLabels(index - 1).rect.X, magLabels(index - 1).rect.Y)
            End If
        Next
        Invalidate()
        ' Cleared first, so LastIndex ends as i when a label was highlighted and 0 otherwise.
        LastIndex = 0
        If i > 0 And i <> LastIndex Then
            cB.Color = m_HighlightColor
            G.DrawString(magLabels(i - 1).txt, m_LabelFont, cB, _
                magLabels(i - 1).rect.X, magLabels(i - 1).rect.Y)
            Invalidate()
            LastIndex = i
        End If
        G.Dispose()
        cB.Dispose()

    End Sub
    ''' <summary>
    ''' Zoom is cut to tens, and perCent is its fraction of the way from 110 to the lens's step; the
    ''' button rises that fraction of the usable gap above the label. Example: label centre 290,
    ''' button height 20, step 200, space 40, zoom 155 becomes 150, perCent 40/90, so Y = 290 - 10 -
    ''' 13.3 - 5 - 10, about 252. Zoom 100 or below centres the button on the label.
    ''' </summary>
    Private Sub SetButton(ByVal lens As Integer, ByVal zoom As Integer)
        If magZoom Is Nothing Then Exit Sub
        If magLabels Is Nothing Then Exit Sub
        Dim perCent As Single = 10 * (zoom \ 10)
        perCent -= 110
        perCent /= (magZoom(lens - 1) - 100 - 10)

        If zoom > 100 Then
            magButton.rect.Y = CInt(magLabels(lens - 1).centerY - magButton.rect.Height \ 2 - _
                perCent * (space - upperSnap - lowerSnap) - upperSnap - magButton.rect.Height \ 2)
        Else
            magButton.rect.Y = magLabels(lens - 1).centerY - magButton.rect.Height \ 2
        End If
        Invalidate()
    End Sub
    ''' <summary>
    ''' Only the vertical extent is tested; x is ignored, so a press anywhere across the width at
    ''' the button's height counts.
    ''' </summary>
    Private Function ButtonHit(ByVal x As Single, ByVal y As Single) As Boolean
        If y > magButton.rect.Y And y < magButton.rect.Y + magButton.rect.Height Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the first label, counting from the bottom, whose rect widened by the snap margins
    ''' contains pY, else 0. Label 1 at 280..300 matches pY 276 through 304.
    ''' </summary>
    Private Function LabelHit(ByVal pY As Integer) As Integer
        Dim index As Integer
        For index = 1 To magLabels.Length
            If pY > magLabels(index - 1).rect.Y - upperSnap And pY < magLabels(index - 1).rect.Y + magLabels(index - 1).rect.Height + lowerSnap Then
                Return index
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Redraws label i in the normal colour into BackBMP; 0 draws nothing.
    ''' </summary>
    Public Sub ResetLabel(ByVal i As Integer)
        Dim G As Graphics
        Dim cB As SolidBrush = New SolidBrush(Color.Empty)
        G = Graphics.FromImage(BackBMP)
        If i > 0 Then
            cB.Color = m_LabelColor
            G.DrawString(magLabels(i - 1).txt, m_LabelFont, cB, _
                magLabels(i - 1).rect.X, magLabels(i - 1).rect.Y)
            Invalidate()
        End If
        G.Dispose()
        cB.Dispose()
    End Sub
    ''' <summary>
    ''' Left press: records the grab offset, then either snaps onto a pressed label or moves the
    ''' button to the press point inside a gap and computes its zoom.
    ''' </summary>
    Private Sub MagSlider_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        If e.Button = MouseButtons.Left Then
            InUse = True
            MDown = New Point(e.X, e.Y)
            ' Pressing on the button keeps the grab point; elsewhere the offset is half the width
            ' and 0, so the button's middle jumps to the pointer.
            If ButtonHit(e.X, e.Y) Then
                MouseOffset.X = e.X - magButton.rect.X
                MouseOffset.Y = e.Y - magButton.rect.Y - magButton.rect.Height \ 2
            Else : MouseOffset.X = magButton.rect.Width \ 2
                MouseOffset.Y = 0
            End If

            ' On a label, the button is centred on it (zoom 0 makes SetButton centre it) and zoom
            ' 100 is reported if it differs, whichever label was pressed; the lens itself changes
            ' only on release.
            newLens = LabelHit(e.Y)
            snap = False
            If newLens > 0 Then
                SetButton(newLens, 0)
                tmpZoom = 100
                If tmpZoom <> m_CurrentZoom And snap = False Then
                    RaiseEvent ChangeZoom(tmpZoom)
                    m_CurrentZoom = tmpZoom
                End If
            Else
                ' In a gap, the label just below the pointer owns the gap.
                newLens = FindNextLabel(e.Y)
                magButton.rect.Y = e.Y - MouseOffset.Y - magButton.rect.Height \ 2

                ' Fraction of the usable gap: distance from the label top up to the button's
                ' middle, less upperSnap, over space - 10. Example: label top 280, press at 255
                ' with no offset, space 40: (280 - 255 - 5) / 30 = 0.667, so zoom is 110 + 0.667 *
                ' 90 = 170 for step 200. SetButton maps 170 back to the same middle.
                Dim perCent As Single = (magLabels(newLens - 1).rect.Y - (e.Y - MouseOffset.Y) - upperSnap) / (space - upperSnap - lowerSnap)
                tmpZoom = CInt(110 + perCent * (magZoom(newLens - 1) - 110))
                tmpZoom = 10 * (tmpZoom \ 10)
                ' Capped at the lens's top zoom, as in MouseMove, for a press above the top of the gap.
                If tmpZoom > magZoom(newLens - 1) Then tmpZoom = magZoom(newLens - 1)
                ' ChangeZoom is raised only for the current lens's gap; a press in another lens's
                ' gap leaves the lens change to MouseUp.
                If newLens = m_CurrentLens Then
                    If tmpZoom <> m_CurrentZoom And snap = False Then
                        RaiseEvent ChangeZoom(tmpZoom)
                        m_CurrentZoom = tmpZoom
                    End If
                End If
                Invalidate()
            End If

        End If

    End Sub
    Dim LastY As Integer

    ''' <summary>
    ''' Dragging moves or snaps the button and reports zoom; with no button held, the move only
    ''' updates the hover highlight.
    ''' </summary>
    Private Sub MagSlider_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim index As Integer
        If e.Button = MouseButtons.Left Then
            ' Horizontal moves change nothing here, so a repeated Y is skipped.
            If e.Y.Equals(LastY) Then Exit Sub
            LastY = e.Y
            ' Where the button's middle would go, given the grab offset.
            Dim Y As Integer = CInt(e.Y - MouseOffset.Y)
            ' The button may not rise past the top edge or sink below the middle of the bottom
            ' label.
            If Y < (magButton.rect.Height \ 2 + 3) Then Exit Sub
            If Y >= magLabels(0).rect.Y + magLabels(0).rect.Height \ 2 Then Exit Sub
            ' Entering a label's snap zone centres the button on it once, with snap stopping
            ' repeats; coming back onto the current lens's label reports zoom 100.
            index = LabelHit(Y)
            If index > 0 Then
                If snap = False Then
                    magButton.rect.Y = magLabels(index - 1).centerY - magButton.rect.Height \ 2
                    snap = True
                    newLens = index
                    If newLens = m_CurrentLens And tmpZoom <> 100 Then
                        tmpZoom = 100
                        RaiseEvent ChangeZoom(tmpZoom)
                        m_CurrentZoom = tmpZoom
                    End If
                End If
            Else
                ' In a gap the button follows the pointer and leaves snap mode.
                magButton.rect.Y = Y - magButton.rect.Height \ 2
                snap = False
            End If
            If snap = False Then
                ' The gap owner is found from the button's top edge; a top below the bottom
                ' label's top falls back to lens 1.
                newLens = FindNextLabel(magButton.rect.Y)
                If newLens < 1 Then newLens = 1
                Dim perCent As Single = (magLabels(newLens - 1).rect.Y - Y - upperSnap) / (space - upperSnap - lowerSnap)
                ' Same mapping as on press, 110 plus the fraction of (step - 110) cut to tens:
                ' 0.667 of 90 gives 60, so 170.
                tmpZoom = CInt(110 + ((perCent * (magZoom(newLens - 1) - 110)) \ 10) * 10)
                If tmpZoom > magZoom(newLens - 1) Then tmpZoom = magZoom(newLens - 1)
                If newLens = m_CurrentLens Then
                    If tmpZoom <> m_CurrentZoom And snap = False Then
                        RaiseEvent ChangeZoom(tmpZoom)
                        m_CurrentZoom = tmpZoom
                    End If
                End If
            End If
            Invalidate()


        ElseIf e.Button = MouseButtons.None Then
            ' Hover highlight follows the label under the pointer, 0 outside all of them.
            index = LabelHit(e.Y)

            HighlightLabel(index)
        End If


    End Sub
    ''' <summary>
    ''' Release commits a lens change: the old label's colour is reset, the new one highlighted,
    ''' ChangeLens raised, and the button centred on the new label with zoom set to 100 without a
    ''' ChangeZoom event. Releasing over the current lens leaves the button and zoom where the drag
    ''' put them.
    ''' </summary>
    Private Sub MagSlider_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If e.Button = MouseButtons.Left Then
            If newLens <> m_CurrentLens Then
                ResetLabel(m_CurrentLens)
                HighlightLabel(newLens)
                m_CurrentLens = newLens
                RaiseEvent ChangeLens(m_CurrentLens)
                magButton.rect.Y = magLabels(newLens - 1).centerY - magButton.rect.Height \ 2
                If m_CurrentZoom <> 100 Then
                    m_CurrentZoom = 100
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears any hover highlight once the pointer leaves.
    ''' </summary>
    Private Sub MagSlider_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        HighlightLabel(0)
    End Sub
    ''' <summary>
    ''' Without a bitmap the button is a rounded rectangle in ButtonColor with ButtonTransparency as
    ''' alpha; with one, the keyholed copy is stretched into the button rect.
    ''' </summary>
    Private Sub MagSlider_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If m_ButtonBitmap0 Is Nothing Then
            DrawPath(e.Graphics, magButton.rect, Color.FromArgb(m_ButtonTransparency, m_ButtonColor.R, m_ButtonColor.G, m_ButtonColor.B), _
                     m_ButtonCorner)
        Else
            e.Graphics.DrawImage(m_ButtonBitmap1, magButton.rect)
        End If
    End Sub
    ''' <summary>
    ''' Label positions and the gap depend on the size, so the layout is rebuilt and only then is
    ''' the button placed again.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        Dim G As Graphics
        If m_BackGroundBitmap Is Nothing Then
            BackBMP = New Bitmap(Width, Height)
            G = Graphics.FromImage(BackBMP)
            G.Clear(BackColor)
        Else
            BackBMP = New Bitmap(m_BackGroundBitmap, Width + 2, Height + 2)
        End If
        UpdateBackground()
        SetButton(m_CurrentLens, m_CurrentZoom)
    End Sub
End Class
''' <summary>
''' In design mode, removes the listed inherited properties from the Properties window;
''' BackgroundImage is among them because the control assigns it itself.
''' </summary>
Public Class MagSliderControlDesigner
    Inherits System.Windows.Forms.Design.ControlDesigner
    Dim unusedProperties() As String

    ' Constructor.
    Public Sub New()
        ' Identify all the properties to remove here in an array.
        unusedProperties = New String() {"AccessibleDescription", "AccessibleName", _
                                         "AccessibleRole", "AllowDrop", "AutoScroll", _
                                         "AutoScrollMargin", "AutoScrollMinSize", _
                                         "BackgroundImage", "CausesValidation", _
                                         "Dock", "DockPadding", "Font", "ForeColor", _
                                         "ImeMode", "RightToLeft", "TabIndex", "TabStop", "Tag"}
    End Sub

    ' Override PostFilterProperties to remove unused properties.
    Protected Overrides Sub PostFilterProperties(ByVal Properties As System.Collections.IDictionary)
        Dim p As Integer

        ' Remove the unused properties.
        For p = 0 To unusedProperties.GetUpperBound(0)
            Properties.Remove(unusedProperties(p))
        Next p

        ' Invoke the PostFilterProperties method of the base class.
        MyBase.PostFilterProperties(Properties)
    End Sub

End Class

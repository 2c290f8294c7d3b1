''' <summary>
''' Tests MagSlider by feeding it mouse input through its protected On handlers, with no real
''' window. Each test then checks the ChangeZoom and ChangeLens values it recorded, the positions of
''' labels and button, and pixels of the slider's BackgroundImage. Every test builds and disposes
''' its own TestSlider, so no state is carried from one test to the next. A drag is always given as
''' Press, then Drag, then Release, which is the order the slider's handlers see from Windows Forms.
''' </summary>
Public Class MagSliderTests
    ' Gives the slider mouse input the way Windows Forms does, so that its Handles subs run.
    Private Class TestSlider
        Inherits MagSlider
        ''' <summary>
        ''' Every raised value is added in order by the handlers attached in New, so tests can check
        ''' whole sequences and also that no event was raised.
        ''' </summary>
        Public ReadOnly Zooms As New List(Of Integer)
        Public ReadOnly Lenses As New List(Of Integer)

        Public Sub New()
            Size = New Size(150, 330)
            AddHandler ChangeZoom, Sub(zoom) Zooms.Add(zoom)
            AddHandler ChangeLens, Sub(lens) Lenses.Add(lens)
        End Sub

        Public Sub Press(y As Integer)
            ' Width \ 2 puts the pointer on the slider's vertical centre line, and the left button
            ' with a click count of 1 makes this a press.
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, Width \ 2, y, 0))
        End Sub

        Public Sub Hover(y As Integer)
            ' With no button held, the slider treats the move as hovering rather than dragging.
            OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, Width \ 2, y, 0))
        End Sub

        ' Moves the pressed pointer one pixel at a time from y to toY.
        Public Sub Drag(y As Integer, toY As Integer)
            ' The sign makes the step +1 or -1, so the loop goes either way and includes both
            ' ends: Drag(10, 7) moves through 10, 9, 8 and 7.
            For i As Integer = y To toY Step Math.Sign(toY - y)
                OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, Width \ 2, i, 0))
            Next
        End Sub

        Public Sub Release(y As Integer)
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, Width \ 2, y, 0))
        End Sub

        Public Sub MouseOut()
            OnMouseLeave(EventArgs.Empty)
        End Sub

        Public Function LabelCentre(lens As Integer) As Integer
            ' Lenses are numbered from 1 here, while magLabels is indexed from 0.
            Return magLabels(lens - 1).centerY
        End Function

        Public Function ButtonCentre() As Integer
            ' Integer division gives the button's middle row: Y 100 and Height 25 give 112.
            Return magButton.rect.Y + magButton.rect.Height \ 2
        End Function

        ' Pixels of exactly colour c inside lens's label in the background image.
        Public Function LabelPixels(lens As Integer, c As Color) As Integer
            Dim bmp As Bitmap = CType(BackgroundImage, Bitmap)
            ' Clipping the label to the bitmap keeps GetPixel inside the image.
            Dim r As Rectangle = Rectangle.Intersect(magLabels(lens - 1).rect, New Rectangle(Point.Empty, bmp.Size))
            Dim n As Integer
            For x As Integer = r.Left To r.Right - 1
                For y As Integer = r.Top To r.Bottom - 1
                    ' ToArgb compares only the colour value, since Color equality also compares
                    ' whether the colour is named.
                    If bmp.GetPixel(x, y).ToArgb = c.ToArgb Then n += 1
                Next
            Next
            Return n
        End Function
    End Class

    <Fact>
    Public Sub SetLabelsStacksTheLensesWithTheCurrentOneHighlightedAndTheButtonOnIt()
        Using slider As New TestSlider
            slider.SetLabels("1x", "2x", "3x")
            Assert.True(slider.LabelPixels(1, slider.HighlightColor) > 0)
            For lens As Integer = 2 To 3
                ' Higher lenses sit higher up, so their centres have smaller Y values.
                Assert.True(slider.LabelCentre(lens) < slider.LabelCentre(lens - 1))
                Assert.True(slider.LabelPixels(lens, slider.LabelColor) > 0)
                Assert.Equal(0, slider.LabelPixels(lens, slider.HighlightColor))
            Next
            ' The button rests on the current lens, which starts as lens 1.
            Assert.Equal(slider.LabelCentre(1), slider.ButtonCentre)
        End Using
    End Sub

    <Fact>
    Public Sub AClickOnALabelSelectsItsLensAtZoom100()
        Using slider As New TestSlider
            slider.CurZoom = 150
            slider.Press(slider.LabelCentre(3))
            ' The zoom goes back to 100 as soon as the button is pressed, but the lens is only
            ' committed on release.
            Assert.Equal({100}, slider.Zooms)
            Assert.Empty(slider.Lenses)
            slider.Release(slider.LabelCentre(3))
            Assert.Equal({3}, slider.Lenses)
            Assert.Equal(3, slider.CurLens)

            ' At zoom 100 already, a click raises no ChangeZoom.
            slider.Press(slider.LabelCentre(2))
            slider.Release(slider.LabelCentre(2))
            Assert.Equal({3, 2}, slider.Lenses)
            Assert.Equal({100}, slider.Zooms)
        End Using
    End Sub

    <Fact>
    Public Sub DraggingAboveTheCurrentLensRaisesZoomInTensUpToItsTopZoom()
        Using slider As New TestSlider
            ' The assertions below read 200 as lens 1's top zoom, treat lens 2's value as out of
            ' range, and expect lens 5 to top out at 200.
            slider.SetZoomSteps(200, 1500, 300, 200, 200)
            Dim label1 As Integer = slider.LabelCentre(1)
            ' The last pointer place below lens 2's snap zone.
            Dim gapTop As Integer = slider.magLabels(1).rect.Bottom + 5
            slider.Press(label1)
            slider.Drag(label1, gapTop)
            Assert.Equal(110, slider.Zooms.First)
            Assert.Equal(200, slider.Zooms.Last)
            For i As Integer = 0 To slider.Zooms.Count - 1
                ' Each raised zoom is a multiple of 10 and larger than the one before, starting at
                ' 110.
                Assert.Equal(0, slider.Zooms(i) Mod 10)
                If i > 0 Then Assert.True(slider.Zooms(i) > slider.Zooms(i - 1))
            Next
            Assert.Equal(200, slider.CurZoom)

            ' Back into the label's snap zone.
            slider.Drag(gapTop, label1)
            Assert.Equal(100, slider.Zooms.Last)
            Assert.Equal(100, slider.CurZoom)
            ' Out again: each step is raised again, from the first.
            Dim raised As Integer = slider.Zooms.Count
            slider.Drag(label1, gapTop)
            ' Leaving the snap zone a second time raises the steps again from 110 instead of
            ' skipping values raised before.
            Assert.Equal(110, slider.Zooms(raised))
            slider.Drag(gapTop, label1)
            slider.Release(label1)
            ' Releasing on the lens that was already current raises no ChangeLens.
            Assert.Empty(slider.Lenses)

            ' Lens 2's top zoom was out of range and became 100.
            slider.CurLens(True) = 2
            slider.Zooms.Clear()
            Dim label2 As Integer = slider.LabelCentre(2)
            slider.Press(label2)
            slider.Drag(label2, slider.magLabels(2).rect.Bottom + 5)
            Assert.DoesNotContain(slider.Zooms, Function(zoom) zoom > 100)

            ' A press above the top lens's gap is capped at its top zoom too.
            slider.CurLens(True) = 5
            ' y = 1 lies above every label, and the zoom is still limited to lens 5's top zoom.
            slider.Press(1)
            Assert.Equal(200, slider.CurZoom)
        End Using
    End Sub

    <Fact>
    Public Sub DraggingOntoAnotherLensAndReleasingCommitsItAtZoom100()
        Using slider As New TestSlider
            slider.Press(slider.LabelCentre(1))
            slider.Drag(slider.LabelCentre(1), slider.LabelCentre(2))
            ' Passing over another lens during a drag does not commit it.
            Assert.Empty(slider.Lenses)
            slider.Release(slider.LabelCentre(2))
            Assert.Equal({2}, slider.Lenses)
            Assert.Equal(2, slider.CurLens)
            Assert.Equal(100, slider.CurZoom)
        End Using
    End Sub

    <Fact>
    Public Sub HoveringALabelHighlightsItUntilThePointerLeaves()
        Using slider As New TestSlider
            slider.Hover(slider.LabelCentre(3))
            Assert.True(slider.LabelPixels(3, slider.HighlightColor) > 0)
            slider.Hover(slider.LabelCentre(4))
            Assert.Equal(0, slider.LabelPixels(3, slider.HighlightColor))
            Assert.True(slider.LabelPixels(4, slider.HighlightColor) > 0)
            slider.MouseOut()
            Assert.Equal(0, slider.LabelPixels(4, slider.HighlightColor))
            ' Once the pointer leaves, the highlight goes back to the current lens.
            Assert.True(slider.LabelPixels(1, slider.HighlightColor) > 0)
        End Using
    End Sub

    <Fact>
    Public Sub AProgramSetsTheLensAndTheZoom()
        Using slider As New TestSlider
            slider.CurLens(True) = 3
            ' Setting the same lens a second time raises no second event.
            slider.CurLens(True) = 3
            Assert.Equal({3}, slider.Lenses)
            Assert.Equal(slider.LabelCentre(3), slider.ButtonCentre)
            slider.CurZoom(True) = 150
            Assert.Equal({150}, slider.Zooms)
            ' A zoom above 100 moves the button more than five pixels above its lens label.
            Assert.True(slider.ButtonCentre < slider.LabelCentre(3) - 5)
        End Using
    End Sub

    <Fact>
    Public Sub AppearanceRules()
        Using slider As New TestSlider With {.BackColor = Color.White}
            ' A keyhole shows the background through the centre of the button bitmap.
            slider.CurZoom = 150
            Using bmp As New Bitmap(40, 20), g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Yellow)
                slider.ButtonBitmap = bmp
            End Using
            ' A centred 20 by 10 keyhole shows the white BackColor at the button's middle, while a
            ' pixel five in from its left edge still shows the yellow bitmap.
            slider.ButtonKeyhole = New Size(20, 10)
            Dim button As Rectangle = slider.magButton.rect
            Using shot As New Bitmap(slider.Width, slider.Height)
                slider.DrawToBitmap(shot, New Rectangle(Point.Empty, shot.Size))
                Assert.Equal(Color.White.ToArgb, shot.GetPixel(slider.Width \ 2, slider.ButtonCentre).ToArgb)
                Assert.Equal(Color.Yellow.ToArgb, shot.GetPixel(button.X + 5, slider.ButtonCentre).ToArgb)
            End Using

            slider.ButtonCorner = 1000
            ' The corner radius is limited to half the button height.
            Assert.Equal(button.Height \ 2, slider.ButtonCorner)

            slider.BorderWidth = 50
            ' The border is limited to the range 0 to 10. At 10, pixel (2, 2) lies in the border
            ' and is painted LabelColor; at 0 it shows the back colour.
            Assert.Equal(10, slider.BorderWidth)
            Assert.Equal(slider.LabelColor.ToArgb, CType(slider.BackgroundImage, Bitmap).GetPixel(2, 2).ToArgb)
            slider.BorderWidth = -3
            Assert.Equal(0, slider.BorderWidth)
            Assert.Equal(Color.White.ToArgb, CType(slider.BackgroundImage, Bitmap).GetPixel(2, 2).ToArgb)

            slider.ButtonSize = New Size(60, 30)
            Assert.Equal(New Size(60, 30), slider.ButtonSize)
            slider.ButtonSize = New Size(0, 30)
            ' A zero width is not accepted, and the size reported is the one button held before 60
            ' by 30 was set.
            Assert.Equal(button.Size, slider.ButtonSize)
        End Using
    End Sub

    <Fact>
    Public Sub APressRaisesIsInUse()
        Using slider As New TestSlider
            Dim uses As New List(Of Boolean)
            AddHandler slider.IsInUse, Sub(use) uses.Add(use)
            ' A press anywhere, here five pixels from the top, raises IsInUse once with True.
            slider.Press(5)
            Assert.Equal({True}, uses)
        End Using
    End Sub

    <Fact>
    Public Sub TheDesignerHidesTheListedProperties()
        Using surface As New ComponentModel.Design.DesignSurface
            ' The slider is placed on a root component, as on a form in a designer.
            surface.BeginLoad(GetType(UserControl))
            Dim host = CType(surface.GetService(GetType(ComponentModel.Design.IDesignerHost)), ComponentModel.Design.IDesignerHost)
            Dim slider = host.CreateComponent(GetType(MagSlider))
            Dim properties = ComponentModel.TypeDescriptor.GetProperties(slider)
            ' A property hidden from the designer is absent from the collection, so the indexer
            ' returns Nothing.
            Assert.Null(properties("BackgroundImage"))
            Assert.Null(properties("Font"))
            Assert.NotNull(properties("ButtonColor"))
        End Using
    End Sub
End Class

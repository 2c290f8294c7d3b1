' Mono's Windows Forms is not made for controls on several threads at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ListBoxExTests
    ' 120 is not a whole number of 16 pixel rows plus the border, so the list snaps its height
    ' when its window is made; 100 already fits, and nothing resizes or moves it.
    <Theory>
    <InlineData(120)>
    <InlineData(100)>
    Public Sub UnselectedRowsShowTheParentsBackgroundAndTheSelectedRowSelColor(height As Integer)
        Using form As New Form With {.BackColor = Color.Lime}
            Dim list As New ListBoxEx With {.Location = New Point(10, 10), .Size = New Size(150, height), .SelColor = Color.Blue}
            list.Items.AddRange(New Object() {"one", "two", "three", "four"})
            form.Controls.Add(list)
            form.Show()
            list.SelectedIndex = 1
            Application.DoEvents()
            Using shot As Bitmap = Painted(list)
                Assert.Equal(Color.Lime.ToArgb, shot.GetPixel(130, 8).ToArgb)
                Assert.Equal(Color.Blue.ToArgb, shot.GetPixel(130, 24).ToArgb)
            End Using

            ' Refresh captures the parent's background again.
            form.BackColor = Color.Yellow
            list.Refresh()
            Using shot As Bitmap = Painted(list)
                Assert.Equal(Color.Yellow.ToArgb, shot.GetPixel(130, 8).ToArgb)
            End Using

            ' Moved onto another parent in the same place, it shows that parent's background.
            Dim panel As New Panel With {.BackColor = Color.Red, .Bounds = form.ClientRectangle}
            form.Controls.Add(panel)
            panel.Controls.Add(list)
            Using shot As Bitmap = Painted(list)
                Assert.Equal(Color.Red.ToArgb, shot.GetPixel(130, 8).ToArgb)
            End Using

            ' Resize is raised, and a list that the program hid stays hidden.
            Dim resized As Boolean
            AddHandler list.Resize, Sub() resized = True
            list.Visible = False
            list.Height += 16
            Assert.True(resized)
            Assert.False(list.Visible)

            ' An empty list paints.
            list.Items.Clear()
            Painted(list).Dispose()
        End Using
    End Sub

    Private Shared Function Painted(list As ListBoxEx) As Bitmap
        Painted = New Bitmap(list.Width, list.Height)
        list.DrawToBitmap(Painted, New Rectangle(Point.Empty, Painted.Size))
    End Function
End Class

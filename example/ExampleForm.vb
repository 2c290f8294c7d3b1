' Hosts a MagSlider and a ListBoxEx, and shows each of their events in a label and as one line on
' standard output.
Public Class ExampleForm
    Inherits Form

    Private WithEvents slider As New P3Controls.MagSlider With {.Location = New Point(10, 10), .Size = New Size(150, 330)}
    Private list As New P3Controls.ListBoxEx With {.Location = New Point(180, 10), .Size = New Size(150, 120)}
    Private lastEvent As New Label With {.Location = New Point(180, 150), .Size = New Size(150, 20), .BackColor = Color.White}

    Public Sub New()
        Text = "P3Controls example"
        ClientSize = New Size(350, 350)
        ' A background that is not plain, so that the list's rows show it.
        Dim back As New Bitmap(ClientSize.Width, ClientSize.Height)
        Using g As Graphics = Graphics.FromImage(back), brush As New Drawing2D.LinearGradientBrush(ClientRectangle, Color.LightSkyBlue, Color.Orange, 45.0F)
            g.FillRectangle(brush, ClientRectangle)
        End Using
        BackgroundImage = back
        list.Items.AddRange(New Object() {"one", "two", "three", "four"})
        Controls.AddRange(New Control() {slider, list, lastEvent})
    End Sub

    Private Sub ShowEvent(text As String)
        lastEvent.Text = text
        Console.WriteLine(text)
    End Sub

    Private Sub slider_ChangeLens(lens As Integer) Handles slider.ChangeLens
        ShowEvent("ChangeLens " & lens)
    End Sub

    Private Sub slider_ChangeZoom(zoom As Integer) Handles slider.ChangeZoom
        ShowEvent("ChangeZoom " & zoom)
    End Sub

    Private Sub slider_IsInUse(use As Boolean) Handles slider.IsInUse
        ShowEvent("IsInUse " & use)
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Application.Run(New ExampleForm)
    End Sub
End Class

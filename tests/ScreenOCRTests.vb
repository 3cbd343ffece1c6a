' Drives the built ScreenOCR.exe as its users do: its own process, clicks and keys by xdotool.
Public Class ScreenOCRTests
    Implements IDisposable

    Private App As Process
    Private Page As Form

    Private Function Run(ByVal Command As String) As String
        Dim Info As New ProcessStartInfo("sh", "-c '" & Command & "'")
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Dim P As Process = Process.Start(Info)
        Run = P.StandardOutput.ReadToEnd().Trim()
        P.WaitForExit()
    End Function

    ' Waits for the visible window with this name to show, or to go; gives its geometry, "" if none.
    Private Function Geometry(ByVal Name As String, Optional ByVal Gone As Boolean = False) As String
        Dim Found As String = ""
        For Tries As Integer = 1 To 40
            Found = Run("xdotool search --onlyvisible --name ^" & Name & "$ getwindowgeometry --shell")
            If (Found = "") = Gone Then Exit For
            Threading.Thread.Sleep(250)
        Next
        Return Found
    End Function

    Private Sub Start(Optional ByVal TessData As String = Nothing)
        Dim Info As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScreenOCR.exe") & """")
        Info.UseShellExecute = False
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        If TessData IsNot Nothing Then Info.EnvironmentVariables("TESSDATA_PREFIX") = TessData
        App = Process.Start(Info)
        Assert.NotEqual("", Geometry("Capture"))
    End Sub

    Private Sub Capture()
        Run("xdotool search --onlyvisible --name ^Capture$ mousemove --window %1 20 10 click 1")
        Assert.Contains("X=0" & vbLf & "Y=0" & vbLf & "WIDTH=" & Screen.PrimaryScreen.Bounds.Width & vbLf & "HEIGHT=" & Screen.PrimaryScreen.Bounds.Height, Geometry("ShotSelector"))
    End Sub

    Private Sub Drag(ByVal Area As Rectangle)
        Run("xdotool mousemove " & Area.Left & " " & Area.Top & " mousedown 1 sleep 0.3 mousemove " & Area.Right - 40 & " " & Area.Bottom & " sleep 0.3 mousemove " & Area.Right & " " & Area.Bottom & " sleep 0.5")
    End Sub

    Private Function Shot(ByVal Area As Rectangle) As Bitmap
        Shot = New Bitmap(Area.Width, Area.Height)
        Graphics.FromImage(Shot).CopyFromScreen(Area.Location, Point.Empty, Area.Size)
    End Function

    ' Shows text of the test's own making, black on white; gives the screen area around it.
    Private Function ShowText(ByVal Text As String) As Rectangle
        Page = New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(300, 300), .Size = New Size(600, 150), .BackColor = Color.White}
        Page.Controls.Add(New Label With {.Text = Text, .Font = New Font(FontFamily.GenericSansSerif, 28), .AutoSize = True, .Location = New Point(20, 40)})
        Page.Show()
        For Tries As Integer = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Next
        Dim Area As Rectangle = Page.RectangleToScreen(Page.ClientRectangle)
        Area.Inflate(-10, -10)
        Return Area
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not App.HasExited Then App.Kill()
        App.WaitForExit()
        If Page IsNot Nothing Then Page.Dispose()
    End Sub

    <Fact>
    Public Sub StartShowsTheMainWindowWithItsCaptureButton()
        Start()
        Assert.NotEqual("", Geometry("ScreenOCR"))
    End Sub

    <Fact>
    Public Sub CaptureCoversTheScreenEachTime()
        Start()
        Capture()
        Run("xdotool key Escape")
        Capture()
    End Sub

    <Fact>
    Public Sub EscapeHidesTheOverlay()
        Start()
        Capture()
        Run("xdotool key Escape")
        Assert.Equal("", Geometry("ShotSelector", True))
    End Sub

    <Fact>
    Public Sub SelectingTextPutsItOnTheClipboard()
        Dim Area As Rectangle = ShowText("Café don’t panic")
        Start()
        Capture()
        Drag(Area)
        Dim Outline As Color = Shot(New Rectangle(Area.Left + 100, Area.Top - 1, 1, 1)).GetPixel(0, 0)
        Run("xdotool mouseup 1")
        Assert.Equal(Color.Black.ToArgb(), Outline.ToArgb())
        Assert.Equal("", Geometry("ShotSelector", True))
        Assert.Equal("Café don't panic", Run("xclip -o -selection clipboard"))
    End Sub

    <Fact>
    Public Sub FailingEngineShowsTheMessageAndKeepsTheClipboard()
        Run("printf kept | xclip -selection clipboard >/dev/null")
        Dim Area As Rectangle = ShowText("Hello")
        Dim Empty As String = IO.Path.Combine(IO.Path.GetTempPath(), "ScreenOCR-no-tessdata")
        IO.Directory.CreateDirectory(Empty)
        Start(Empty)
        Capture()
        Drag(Area)
        Run("xdotool mouseup 1")
        Assert.NotEqual("", Geometry("OK"))
        ' The message, read off the screen enlarged twice as the program itself does.
        Dim Bounds As Rectangle = Screen.PrimaryScreen.Bounds
        Dim Big As New Bitmap(Bounds.Width * 2, Bounds.Height * 2)
        Graphics.FromImage(Big).DrawImage(Shot(Bounds), 0, 0, Big.Width, Big.Height)
        Big.Save(IO.Path.Combine(Empty, "screen.png"))
        Assert.Contains("Unable to convert text - Tesseract OCR engine is not working", Run("tesseract " & Empty & "/screen.png stdout"))
        Assert.Equal("kept", Run("xclip -o -selection clipboard"))
    End Sub

End Class

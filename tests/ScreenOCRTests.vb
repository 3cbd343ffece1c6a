' Drives the built ScreenOCR.exe as its users do: its own process, clicks and keys by xdotool.
Public Class ScreenOCRTests
    Implements IDisposable

    Private App As Process
    Private Page As Form

    ''' <summary>
    ''' Runs the command through sh -c with standard output redirected, and reads all of it before
    ''' waiting for exit. The result is trimmed, so a command that prints only whitespace counts as
    ''' no output.
    ''' </summary>
    Private Function Run(ByVal Command As String) As String
        Dim Info As New ProcessStartInfo("sh", "-c '" & Command & "'")
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Dim P As Process = Process.Start(Info)
        Run = P.StandardOutput.ReadToEnd().Trim()
        P.WaitForExit()
    End Function

    ' Runs the command until it prints something, or with Gone until it prints nothing; gives its last output.
    Private Function WaitFor(ByVal Command As String, Optional ByVal Gone As Boolean = False) As String
        For Tries As Integer = 1 To 40
            WaitFor = Run(Command)
            ' With Gone False the loop stops on the first non-empty output; with Gone True it
            ' stops on the first empty one. Forty tries 250 ms apart give up after about 10 s and
            ' return whatever came last.
            If (WaitFor = "") = Gone Then Exit For
            Threading.Thread.Sleep(250)
        Next
    End Function

    Private Function Visible(ByVal Name As String) As String
        ' The ^ and $ anchors match only a window whose title is exactly Name. xdotool prints one
        ' window id per line, or nothing when no such window is visible.
        Return "xdotool search --onlyvisible --name ^" & Name & "$"
    End Function

    Private Sub Start(Optional ByVal TessData As String = Nothing)
        ' MONO_IOMAP is set for the app's process only. TESSDATA_PREFIX is also set only when a
        ' test passes a directory, and the app reads it for its language data.
        Dim Info As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScreenOCR.exe") & """")
        Info.UseShellExecute = False
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        If TessData IsNot Nothing Then Info.EnvironmentVariables("TESSDATA_PREFIX") = TessData
        App = Process.Start(Info)
        ' Start returns only after the Capture window is visible, and fails if it does not appear
        ' within WaitFor's limit.
        Assert.NotEqual("", WaitFor(Visible("Capture")))
    End Sub

    Private Sub Capture()
        ' %1 is the first window the search found; the click lands 20,10 pixels inside it.
        Run(Visible("Capture") & " mousemove --window %1 20 10 click 1")
        ' On a 1920x1080 screen, the overlay's geometry must read X=0, Y=0, WIDTH=1920,
        ' HEIGHT=1080, one per line.
        Assert.Contains("X=0" & vbLf & "Y=0" & vbLf & "WIDTH=" & Screen.PrimaryScreen.Bounds.Width & vbLf & "HEIGHT=" & Screen.PrimaryScreen.Bounds.Height, WaitFor(Visible("ShotSelector") & " getwindowgeometry --shell"))
        ' Keys reach the overlay once the window manager has given it the focus.
        WaitFor("xdotool getactivewindow getwindowname | grep -x ShotSelector")
    End Sub

    Private Sub Drag(ByVal Area As Rectangle)
        ' Presses at the top-left, moves to 40 pixels short of the bottom-right, then to the
        ' corner itself, pausing between moves. The button stays down so the caller chooses when
        ' to release it.
        Run("xdotool mousemove " & Area.Left & " " & Area.Top & " mousedown 1 sleep 0.3 mousemove " & Area.Right - 40 & " " & Area.Bottom & " sleep 0.3 mousemove " & Area.Right & " " & Area.Bottom & " sleep 0.5")
    End Sub

    Private Function Shot(ByVal Area As Rectangle) As Bitmap
        Shot = New Bitmap(Area.Width, Area.Height)
        Graphics.FromImage(Shot).CopyFromScreen(Area.Location, Point.Empty, Area.Size)
    End Function

    ' Shows text of the test's own making, black on white; gives the screen area around it.
    Private Function ShowText(ByVal Text As String) As Rectangle
        ' A fixed position of 300,300 lets the test know where the text lands on screen.
        Page = New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(300, 300), .Size = New Size(600, 150), .BackColor = Color.White}
        Page.Controls.Add(New Label With {.Text = Text, .Font = New Font(FontFamily.GenericSansSerif, 28), .AutoSize = True, .Location = New Point(20, 40)})
        Page.Show()
        ' Pumps messages for about one second so the page is painted before the app takes its
        ' screenshot.
        For Tries As Integer = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Next
        Dim Area As Rectangle = Page.RectangleToScreen(Page.ClientRectangle)
        ' Shrinking by 10 on each side keeps a drag between the area's corners inside the white
        ' client area.
        Area.Inflate(-10, -10)
        Return Area
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the app if it is still running and waits for it, so no window is left for the next
        ' test.
        If Not App.HasExited Then App.Kill()
        App.WaitForExit()
        If Page IsNot Nothing Then Page.Dispose()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub StartShowsTheMainWindowWithItsCaptureButton()
        Start()
        Assert.NotEqual("", WaitFor(Visible("ScreenOCR")))
    End Sub

    <Fact>
    Public Sub EscapeHidesTheOverlay()
        Start()
        Capture()
        Run("xdotool key Escape")
        Assert.Equal("", WaitFor(Visible("ShotSelector"), True))
    End Sub

    <Fact>
    Public Sub SelectingTextPutsItOnTheClipboard()
        Dim Area As Rectangle = ShowText("Café don’t " & ChrW(8220) & "panic" & ChrW(8221))
        Start()
        Capture()
        Drag(Area)
        ' One pixel just above the selection's top edge is read while the button is still held.
        ' Releasing the button ends the overlay.
        Dim Outline As Color = Shot(New Rectangle(Area.Left + 100, Area.Top - 1, 1, 1)).GetPixel(0, 0)
        Run("xdotool mouseup 1")
        Assert.Equal(Color.Black.ToArgb(), Outline.ToArgb())
        Assert.Equal("", WaitFor(Visible("ShotSelector"), True))
        ' The page shows a typographic apostrophe and quotes, but the clipboard must hold plain
        ' ASCII ones.
        Assert.Equal("Café don't ""panic""", Run("xclip -o -selection clipboard"))
    End Sub

    <Fact>
    Public Sub SelectingNoTextOrAStraightLineKeepsTheClipboardAndTheProgram()
        Dim Area As Rectangle = ShowText("")
        Run("printf kept | xclip -selection clipboard >/dev/null")
        Start()
        ' The second selection has zero width, so it is a vertical line; each case must close the
        ' overlay.
        For Each Selection As Rectangle In {Area, New Rectangle(Area.Left, Area.Top, 0, Area.Height)}
            Capture()
            Drag(Selection)
            Run("xdotool mouseup 1")
            Assert.Equal("", WaitFor(Visible("ShotSelector"), True))
        Next
        ' Still running: the overlay comes up again.
        Capture()
        Assert.Equal("kept", Run("xclip -o -selection clipboard"))
    End Sub

    <Fact>
    Public Sub FailingEngineShowsTheMessageAndKeepsTheClipboard()
        Run("printf kept | xclip -selection clipboard >/dev/null")
        ' This empty folder, given as TESSDATA_PREFIX, leaves the app's engine without language
        ' data.
        Dim Empty As String = IO.Path.Combine(IO.Path.GetTempPath(), "ScreenOCR-no-tessdata")
        IO.Directory.CreateDirectory(Empty)
        Start(Empty)
        Capture()
        Drag(New Rectangle(300, 300, 300, 100))
        Run("xdotool mouseup 1")
        ' Mono at times stacks the message under the topmost overlay: once its OK button is up, the overlay goes out of the way.
        WaitFor(Visible("OK"))
        Run(Visible("ShotSelector") & " windowminimize")
        ' The message, read off the screen enlarged twice as the program itself does, once it shows.
        Dim Bounds As Rectangle = Screen.PrimaryScreen.Bounds
        ' A 1920x1080 screen becomes 3840x2160 before tesseract reads it.
        Dim Big As New Bitmap(Bounds.Width * 2, Bounds.Height * 2)
        Dim Message As String = ""
        For Tries As Integer = 1 To 10
            Graphics.FromImage(Big).DrawImage(Shot(Bounds), 0, 0, Big.Width, Big.Height)
            Big.Save(IO.Path.Combine(Empty, "screen.png"))
            ' This tesseract runs with the test's own environment, which lacks the app's
            ' TESSDATA_PREFIX.
            Message = Run("tesseract " & Empty & "/screen.png stdout")
            If Message.Contains("Unable to convert text - Tesseract OCR engine is not working") Then Exit For
        Next
        Assert.Contains("Unable to convert text - Tesseract OCR engine is not working", Message)
        ' The failure must leave the earlier clipboard text in place.
        Assert.Equal("kept", Run("xclip -o -selection clipboard"))
    End Sub

End Class

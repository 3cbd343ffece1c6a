' Lets the user drag a rectangle over a picture box, reads the text in that area with an external
' OCR program, and puts the result on the clipboard. A press records the anchor point and creates
' the drawing surface that the move and release handlers then use, so a press must come first.
' Each move erases the previous outline by repainting MainForm.Img beneath it, then draws the new
' outline. Release copies the screen pixels under the rectangle, enlarges them by Scaling, and
' runs Tesseract.exe on a TIFF file. It then reads the output text and hides the form, and Escape
' cancels without OCR.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Public Class ShotSelector
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' StartX and StartY hold the press point for the whole drag, while X1, Y1, RWidth and RHeight
    ''' hold the current rectangle.
    ''' </summary>
    Private StartX As Integer
    Private StartY As Integer
    Private X1 As Integer
    Private Y1 As Integer
    Private RWidth As Integer
    Private RHeight As Integer
    Private MouseActive As Boolean = False
    Private GraphicsLayer As Graphics
    ''' <summary>
    ''' Enlargement factor applied before OCR, so a 40 by 10 selection becomes an 80 by 20 bitmap.
    ''' </summary>
    Public Scaling As Integer = 2

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Sub PictureBox1MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        StartX = e.X
        X1 = StartX
        RWidth = 1
        StartY = e.Y
        Y1 = StartY
        RHeight = 1
        MouseActive = True
        ' A new surface is made on each press, and the one from the previous drag is released
        ' first.
        If GraphicsLayer IsNot Nothing Then GraphicsLayer.Dispose()
        GraphicsLayer = pictureBox1.CreateGraphics
     End Sub

    Public Sub PictureBox1MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' Moves made before a press, or after release or Escape, are ignored.
        If MouseActive Then
            Dim TmpWidth, TmpHeight, TmpX, TmpY As Integer

            ' The previous rectangle is kept so that its outline can be erased below.
            TmpWidth = RWidth
            TmpHeight = RHeight
            TmpX = X1
            TmpY = Y1

            X1 = StartX
            ' The top-left corner is the smaller of anchor and pointer, so upward drags work:
            ' anchor (50,50) and pointer (30,70) give X1=30, Y1=50 and a 20 by 20 rectangle.
            If X1 > e.X Then X1 = e.X
            Y1 = StartY
            If Y1 > e.Y Then Y1 = e.Y
            ' At least one pixel each way, as on the press, so a straight line still makes a bitmap.
            RWidth = Math.Max(Math.Abs(e.X - StartX), 1)
            RHeight = Math.Max(Math.Abs(e.Y - StartY), 1)

            Dim Rect As Rectangle = New Rectangle(X1 - 1, Y1 - 1, RWidth + 1, RHeight + 1)
            ' Repaints from MainForm.Img the old outline's area, with one pixel of margin each
            ' side, which wipes that outline before the new one is drawn.
            GraphicsLayer.DrawImage(MainForm.Img, New Rectangle(TmpX - 1, TmpY - 1, TmpWidth + 2, TmpHeight + 2), New Rectangle(TmpX - 1, TmpY - 1, TmpWidth + 2, TmpHeight + 2), GraphicsUnit.Pixel)
            GraphicsLayer.DrawRectangle(Pens.Black, Rect)
        End If

    End Sub

    Public Sub PictureBox1MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim BigBmp As Bitmap
        Dim SmallBmp As Bitmap
        Dim objGraphics As Graphics
        Dim RetText As String

  
        MouseActive = False

        ' Repaints the whole image so the outline is gone before the screen is copied.
        GraphicsLayer.DrawImageUnscaled(MainForm.Img, 0, 0)

        BigBmp = New Bitmap(RWidth * Scaling, RHeight * Scaling)
        SmallBmp = New Bitmap(RWidth, RHeight)

        objGraphics = Graphics.FromImage(SmallBmp)
        ' The rectangle's picture-box coordinates are passed as screen coordinates.
        objGraphics.CopyFromScreen(X1, Y1, 0, 0, SmallBmp.Size)
        objGraphics.Dispose()

        objGraphics = Graphics.FromImage(BigBmp)
        objGraphics.DrawImage(SmallBmp, 0, 0, RWidth * Scaling, RHeight * Scaling)
        objGraphics.Dispose()
        SmallBmp.Dispose()

        progressBar1.Value = 10
        StatusPanel.Visible = True

        ' Lets the progress bar repaint between the blocking steps.
        Application.DoEvents()

        If Dir$(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ScreenOCR", vbDirectory) = "" Then
            MkDir(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ScreenOCR")
        End If

        ' Saved through a stream: under Mono, libgdiplus takes a path's backslashes literally.
        Using ImageFile As New IO.FileStream(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ScreenOCR\image.tif", IO.FileMode.Create)
            BigBmp.Save(ImageFile, ImageFormat.Tiff)
        End Using
        BigBmp.Dispose()


        progressBar1.Value = 25
        Application.DoEvents()

        ' With Wait set to True this blocks until Tesseract exits; it receives the image path and
        ' the output base name, which yields output.txt.
        Shell(Application.StartupPath + "\Tesseract.exe """ & Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ScreenOCR\image.tif"" """ & Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ScreenOCR\output""", AppWinStyle.Hide, True)

        progressBar1.Value = 80
        Application.DoEvents()

        Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ScreenOCR\image.tif")

        progressBar1.Value = 90
        Application.DoEvents()

        ' A missing output file is treated as the engine failing.
        If Dir$(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ScreenOCR\output.txt") = "" Then
            MsgBox("Unable to convert text - Tesseract OCR engine is not working.", MsgBoxStyle.Critical, "ScreenOCR")
        Else
            FileOpen(1, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ScreenOCR\output.txt", OpenMode.Binary)

            ' The buffer is sized to the file length so that FileGet reads the whole file into it.
            RetText = Space(CInt(LOF(1)))
            FileGet(1, RetText, , True)
            FileClose(1)

            Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ScreenOCR\output.txt")

            ' Each replacement turns a multi-character sequence, as it arrives from the file, into
            ' a single character.
            RetText = Replace(RetText, Chr(226) & Chr(128) & Chr(153), "'")      'smart quote
            RetText = Replace(RetText, "â€œ", """")     'open quote
            ' The closing quote's last byte has no character in the ANSI code page and arrives as Chr(157).
            RetText = Replace(RetText, "â€" & Chr(157), """")     'final quote
            RetText = Replace(RetText, "Ã©", "é")      'e acute

            ' The engine writes an empty file when it finds no text, and the clipboard takes no empty text.
            If RetText <> "" Then Clipboard.SetText(RetText)

            progressBar1.Value = 100
            Application.DoEvents()
        End If

        ' Both outcomes end by hiding the status panel, the picture box and the form.
        StatusPanel.Visible = False
        pictureBox1.Visible = False
        Me.Hide()

    End Sub

    Public Sub ShotSelectorKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        ' Chr(27) is Escape, which ends the selection without copying or running OCR.
        If e.KeyChar = Chr(27) Then
            MouseActive = False
            pictureBox1.Visible = False
            Me.Hide()
        End If

    End Sub

End Class

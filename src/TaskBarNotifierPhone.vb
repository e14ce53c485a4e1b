''' <summary>
''' A popup at the bottom right of the screen: it appears, shows a title and a text in their
''' rectangles, fonts and colour, stays, then hides. Background and close bitmaps are optional.
''' </summary>
Public Class TaskBarNotifierPhone
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both rectangles are in client coordinates, and OnPaint cuts text that does not fit with an
    ''' ellipsis.
    ''' </summary>
    Public TitleRectangle As New Rectangle(5, 2, 220, 22)
    Public TextRectangle As New Rectangle(5, 24, 220, 40)
    Public TitleClickEnabled As Boolean
    Public TextClickEnabled As Boolean
    ''' <summary>
    ''' Font sizes are in pixels, so the text keeps the same size whatever the screen DPI.
    ''' </summary>
    Public NormalTitleFont As New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel)
    Public NormalContentFont As New Font("Tahoma", 12, FontStyle.Regular, GraphicsUnit.Pixel)
    Public NormalTitleColor As Color = Color.Black
    Private closeBitmap As Bitmap
    Private closeLocation As Point
    Private titleText As String = ""
    Private contentText As String = ""
    Private WithEvents hideTimer As New Timer()

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        ' A manual start position lets the Location set in Show take effect.
        StartPosition = FormStartPosition.Manual
        BackColor = Color.LightYellow
        Size = New Size(230, 70)
    End Sub

    ''' <summary>
    ''' Returning True keeps the user's active window focused when the popup appears.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub SetBackgroundBitmap(ByVal image As Image, ByVal transparencyColor As Color)
        BackgroundImage = image
        ' The form takes the image's size, so the 230 by 70 default no longer holds and the text
        ' rectangles must fit the bitmap.
        Size = image.Size
        TransparencyKey = transparencyColor
    End Sub

    Public Sub SetCloseBitmap(ByVal image As Image, ByVal transparencyColor As Color, ByVal position As Point)
        ' MakeTransparent works on this copy, so the caller's image stays unchanged.
        closeBitmap = New Bitmap(image)
        closeBitmap.MakeTransparent(transparencyColor)
        closeLocation = position
    End Sub

    ''' <summary>Shows the popup for msToShow + msToStay ms, then hides it in msToHide ms.</summary>
    Public Overloads Sub Show(ByVal title As String, ByVal text As String, ByVal msToShow As Integer, ByVal msToStay As Integer, ByVal msToHide As Integer)
        titleText = title
        contentText = text
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' For a 1920 by 1040 working area at the origin, the form is placed at (1680, 960), 10
        ' pixels from the right and bottom edges.
        Location = New Point(area.Right - Width - 10, area.Bottom - Height - 10)
        hideTimer.Stop()
        ' The three durations are only summed, for example 500 + 3000 + 500 = 4000 ms. Math.Max
        ' keeps the interval at least 1, since Timer rejects zero. Stopping the timer first makes
        ' a repeated Show restart the countdown.
        hideTimer.Interval = Math.Max(1, msToShow + msToStay + msToHide)
        MyBase.Show()
        ' Invalidate repaints an already visible popup with the new title and text.
        Invalidate()
        hideTimer.Start()
    End Sub

    Private Sub hideTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles hideTimer.Tick
        ' Stopping the timer makes it fire only once per Show.
        hideTimer.Stop()
        Hide()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If closeBitmap IsNot Nothing Then e.Graphics.DrawImage(closeBitmap, closeLocation)
        TextRenderer.DrawText(e.Graphics, titleText, NormalTitleFont, TitleRectangle, NormalTitleColor, TextFormatFlags.WordBreak Or TextFormatFlags.EndEllipsis)
        TextRenderer.DrawText(e.Graphics, contentText, NormalContentFont, TextRectangle, Color.Black, TextFormatFlags.WordBreak Or TextFormatFlags.EndEllipsis)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If closeBitmap IsNot Nothing AndAlso New Rectangle(closeLocation, closeBitmap.Size).Contains(e.Location) Then Hide()
    End Sub

End Class

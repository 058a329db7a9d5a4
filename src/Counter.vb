' A one-second timer works out the time left until the configured target, stores it as text and
' repaints the form. A picture chosen at random from the settings is drawn at the top left and
' replaced every twenty-one ticks. Settings load lazily from an XML file when the first picture is
' needed, and downloaded pictures stay in the web runtime cache for an hour.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.Net
Imports System.IO
Imports System.Web.Caching
Imports Microsoft.VisualBasic

Public Class counter : Inherits Form

    ''' <summary>
    ''' Pixel gap between the form edge, the picture and the text.
    ''' </summary>
    Const border As Integer = 10

    Private layoutRectangle As RectangleF
    Private graphicRectangle As Rectangle

    Private currentTime As String
    Private formatString As String = "{0} Days, {1} Hours, {2} Minutes and {3} Seconds"
    Private timerCount As Integer = 0
    ''' <summary>
    ''' The picture swaps on the tick after the count reaches this value.
    ''' </summary>
    Private switchPictureTimerCount As Integer = 20
    Private howLong As howLongInfo

    Private currentPicture As Image

    <STAThread()> Public Shared Sub Main()
        Application.Run(New counter)
    End Sub

    Sub New()

        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                    ControlStyles.UserPaint Or _
                    ControlStyles.ResizeRedraw Or _
                    ControlStyles.DoubleBuffer, True)

        InitializeComponent()

        ' Shows the event name only if settings were already loaded by this point; otherwise the
        ' designer's title stays.
        If (Not Me.howLong Is Nothing) Then
            Me.Text = Me.howLong.EventName
        End If
    End Sub

    ''' <summary>
    ''' Puts the picture at (10, 10) and the text to its right: with ImageWidth 120 the text starts
    ''' at X = 140, and a form 440 wide leaves it 290 pixels.
    ''' </summary>
    Private Sub CalculateLayoutRectangle()
        ' The picture rectangle is set only while settings are still unloaded.
        If Me.howLong Is Nothing Then
            LoadNextPicture()

            graphicRectangle.X = border
            graphicRectangle.Y = border
            graphicRectangle.Width = Me.howLong.ImageWidth
            graphicRectangle.Height = Me.howLong.ImageHeight
        End If

        layoutRectangle.X = Me.howLong.ImageWidth + 20
        layoutRectangle.Y = border
        layoutRectangle.Width = Me.Width - layoutRectangle.X - border
        layoutRectangle.Height = Me.Height - layoutRectangle.Y - border
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics

        g.Clear(Me.BackColor)

        ' Set font for use in drawing text.
        Dim drawFont As New Font("Arial", 24, FontStyle.Bold, GraphicsUnit.Point)

        ' Set string format.
        Dim drawFormat As New StringFormat(StringFormatFlags.FitBlackBox)
        drawFormat.Alignment = StringAlignment.Near

        ' Draw string to screen.
        Using drawBrush As New SolidBrush(Me.ForeColor)
            g.DrawString(Me.currentTime, drawFont, drawBrush, layoutRectangle, drawFormat)
        End Using
        drawFont.Dispose()
        drawFormat.Dispose()

        ' Loading lazily covers the first paint and an earlier failed download.
        If (Me.currentPicture Is Nothing) Then LoadNextPicture()
        If (Not Me.currentPicture Is Nothing) Then
            g.DrawImageUnscaled(Me.currentPicture, border, border)
        End If

    End Sub

    Private Sub updateCurrentTime_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updateCurrentTime.Tick
        ' Goes negative once the target passes. With 1 day, 2 hours, 3 minutes and 4 seconds left
        ' the text reads 1 Days, 2 Hours, 3 Minutes and 4 Seconds.
        Dim timeLeft As TimeSpan = Me.howLong.TargetDateTime.Subtract(DateTime.Now)

        Me.currentTime = String.Format(Me.formatString, timeLeft.Days, timeLeft.Hours, timeLeft.Minutes, timeLeft.Seconds)

        ' Ordinary ticks repaint only the text area; the swap tick repaints the whole form for the
        ' new picture.
        If (Me.timerCount < Me.switchPictureTimerCount) Then
            Me.timerCount += 1
            Me.Invalidate(New Rectangle(CInt(layoutRectangle.X), CInt(layoutRectangle.Y), CInt(layoutRectangle.Width), CInt(layoutRectangle.Height)))

        Else
            Me.timerCount = 0
            Me.LoadNextPicture()
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        CalculateLayoutRectangle()
        MyBase.OnResize(e)
    End Sub

    Private Sub LoadSettings()
        Dim xs As XmlSerializer = New XmlSerializer(GetType(howLongInfo))
        ' For a program named HowLong.exe this reads HowLong.xml from the same folder.
        Using sr As New IO.StreamReader(String.Format("{0}{1}", System.IO.Path.Combine(Application.StartupPath, IO.Path.GetFileNameWithoutExtension(System.Windows.Forms.Application.ExecutablePath)), ".xml"))
            howLong = CType(xs.Deserialize(sr), howLongInfo)
        End Using
    End Sub

    Private Sub LoadNextPicture()
        If (Me.howLong Is Nothing) Then LoadSettings()
        Dim id As String
        Dim bmp As Bitmap

        If ((Not Me.howLong Is Nothing) AndAlso (Me.howLong.Pictures.Count > 0)) Then
            ' The upper bound is exclusive, so with three pictures Next(0, 3) returns 0, 1 or 2.
            Dim pictureIndex As Integer = New Random().Next(0, Me.howLong.Pictures.Count)

            id = Me.howLong.Pictures(pictureIndex)

            ' Pictures are cached by address with a fixed one-hour expiry, avoiding repeat
            ' downloads.
            Dim cachedImage As Object = Web.HttpRuntime.Cache.Get(id)

            If (cachedImage Is Nothing) Then
                Dim request As HttpWebRequest = DirectCast(Net.WebRequest.Create(id), HttpWebRequest)
                Try
                    Using response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)

                        If (response.StatusCode = HttpStatusCode.OK) Then
                            Dim responseStream As Stream = response.GetResponseStream()
                            ' A Bitmap needs its stream for as long as it lives, and the response
                            ' closes here, so the picture is read into memory that stays with it.
                            Dim pictureData As New MemoryStream()
                            responseStream.CopyTo(pictureData)
                            bmp = New Bitmap(pictureData)

                            ' add the image into the cache with the specific duration
                            Web.HttpRuntime.Cache.Add(id, bmp, Nothing, Now.AddHours(1), System.Web.Caching.Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing)
                        End If
                    End Using
                Catch ex As WebException
                    If (Not ex.Response Is Nothing) Then ex.Response.Close()
                End Try
            Else
                bmp = CType(cachedImage, Bitmap)
            End If
            ' If the request failed or the response was not OK, bmp is still Nothing, so nothing is
            ' drawn and the next paint retries.
            Me.currentPicture = bmp

        Else
            Me.currentPicture = Nothing
        End If
    End Sub

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        Dim mPoint As Point
        Debug.WriteLine(Control.MousePosition.X)
        ' MousePosition is in screen coordinates, so it is converted before the hit test.
        mPoint = Me.PointToClient(Control.MousePosition)
        If (graphicRectangle.Contains(mPoint)) Then
            ' Opens the address with the system's default handler.
            System.Diagnostics.Process.Start(Me.howLong.ImageURL)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        If (graphicRectangle.Contains(e.X, e.Y)) Then
            Me.Cursor = Windows.Forms.Cursors.Hand
        Else
            Me.Cursor = Windows.Forms.Cursors.Default
        End If
    End Sub

End Class

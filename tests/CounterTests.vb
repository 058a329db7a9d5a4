' Each test writes the settings file the running program reads, creates the window as Main does
' with New counter, and looks at what it holds. Pictures come from a small HTTP server on this
' machine, at the port that HowLong.xml names.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Xunit

''' <summary>
''' Drives the counter window through reflection, reading its private fields and calling its private
''' methods by name, so each test can check state the form does not expose. A picture server starts
''' once, when the class's shared fields are first initialized, and records in requests every
''' address it is asked for. Open writes the settings file, then clears requests, then builds the
''' form, so a test sees the constructor's requests plus its own. Waits for the server thread or a
''' started program are done by sleeping or polling.
''' </summary>
Public Class CounterTests

    ''' <summary>
    ''' HttpListener prefixes must end with a slash; every picture address in these tests starts
    ''' with this text.
    ''' </summary>
    Const server As String = "http://127.0.0.1:8765/"

    ''' <summary>
    ''' Addresses asked of the picture server, in order.
    ''' </summary>
    Shared ReadOnly requests As New List(Of String)
    ''' <summary>
    ''' Shared fields initialize in declaration order, so requests already exists when the serving
    ''' thread first adds to it.
    ''' </summary>
    Shared ReadOnly listener As HttpListener = StartPictureServer()

    Private Shared Function StartPictureServer() As HttpListener
        Dim started As New HttpListener
        started.Prefixes.Add(server)
        started.Start()
        ' One blank 120 by 90 PNG is encoded once and returned for every address, so each download
        ' yields the same bytes.
        Dim picture As New MemoryStream
        Using bmp As New Bitmap(120, 90)
            bmp.Save(picture, ImageFormat.Png)
        End Using
        Dim serve As New Thread(
            Sub()
                Do
                    ' GetContext blocks until a request arrives; the loop never exits, and the
                    ' background flag set below keeps it from holding the process open.
                    Dim context As HttpListenerContext = started.GetContext()
                    SyncLock requests
                        requests.Add(context.Request.Url.AbsoluteUri)
                    End SyncLock
                    ' Only this path gets 404, and the PNG body is still written after it.
                    If context.Request.Url.AbsolutePath = "/missing.png" Then context.Response.StatusCode = 404
                    context.Response.ContentType = "image/png"
                    ' ToArray copies the whole stream whatever its position, so the position Save
                    ' leaves at the end does no harm.
                    context.Response.OutputStream.Write(picture.ToArray(), 0, CInt(picture.Length))
                    context.Response.Close()
                Loop
            End Sub)
        serve.IsBackground = True
        serve.Start()
        Return started
    End Function

    ''' <summary>
    ''' The file counter.LoadSettings reads: the running program's name with .xml, in its folder.
    ''' </summary>
    Private Shared ReadOnly Property SettingsFile As String
        Get
            ' Example: an executable at /x/runner.exe gives /x/runner.xml, so the name follows
            ' whatever program hosts the tests.
            Return Path.Combine(Application.StartupPath, Path.GetFileNameWithoutExtension(Application.ExecutablePath)) & ".xml"
        End Get
    End Property

    Private Shared Function Open(settings As howLongInfo) As counter
        Dim text As New StringWriter
        ' Serializes to text and hands it to the string overload, so both overloads write the file
        ' the same way.
        Call New XmlSerializer(GetType(howLongInfo)).Serialize(text, settings)
        Return Open(text.ToString())
    End Function

    Private Shared Function Open(settingsText As String) As counter
        ' Written before New counter, because the tests check values read from it right after
        ' construction.
        File.WriteAllText(SettingsFile, settingsText)
        SyncLock requests
            requests.Clear()
        End SyncLock
        Return New counter
    End Function

    Private Shared Function Settings(ParamArray pictures() As String) As howLongInfo
        ' A target one day ahead keeps the countdown positive for tests that never set it.
        Dim made As New howLongInfo With {.EventName = "Launch", .TargetDateTime = DateTime.Now.AddDays(1)}
        made.Pictures.AddRange(pictures)
        Return made
    End Function

    Private Shared Function Member(form As counter, name As String) As Object
        ' An unknown name makes GetField return Nothing, and GetValue then throws, failing the
        ' test.
        Return GetType(counter).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form)
    End Function

    Private Shared Sub Run(form As counter, name As String, ParamArray arguments() As Object)
        ' Exceptions thrown inside the method arrive wrapped in TargetInvocationException.
        GetType(counter).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, arguments)
    End Sub

    <Fact>
    Public Sub CountdownTextShowsTimeLeftUntilTarget()
        Dim settings As howLongInfo = CounterTests.Settings()
        ' The extra half second covers time passing before the tick; the expected text still shows
        ' 4 seconds.
        settings.TargetDateTime = DateTime.Now.Add(New TimeSpan(1, 2, 3, 4, 500))
        Using form As counter = Open(settings)
            ' Calls the timer handler directly, with the form as sender, instead of waiting for
            ' the timer.
            Run(form, "updateCurrentTime_Tick", form, EventArgs.Empty)
            Assert.Equal("1 Days, 2 Hours, 3 Minutes and 4 Seconds", Member(form, "currentTime"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreReadFromHowLongXml()
        Using form As counter = Open(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HowLong.xml")))
            Assert.Equal("New Year", form.Text)
            Dim settings As howLongInfo = Member(form, "howLong")
            Assert.Equal(New DateTime(2027, 1, 1), settings.TargetDateTime)
            Assert.Equal({server & "1.png", server & "2.png"}, settings.Pictures.Cast(Of String)())
            Assert.Equal(server, settings.ImageURL)
        End Using
    End Sub

    <Fact>
    Public Sub RandomPictureIsDownloadedOnceAndCached()
        Dim pictures() As String = {server & "a.png", server & "b.png", server & "c.png"}
        Using form As counter = Open(Settings(pictures))
            ' Eleven loads, counting the constructor's, over three pictures must repeat one, so a
            ' request list with no repeats shows that repeats came from the cache.
            For count As Integer = 1 To 10
                Run(form, "LoadNextPicture")
                Thread.Sleep(5)
            Next
            SyncLock requests
                Assert.NotEmpty(requests)
                ' A list equal to its own Distinct asked no address twice.
                Assert.Equal(requests.Distinct(), requests)
                Assert.All(requests, Sub(asked) Assert.Contains(asked, pictures))
                Assert.Contains(Member(form, "currentPicture"), requests.Select(Function(asked) Web.HttpRuntime.Cache.Get(asked)))
            End SyncLock
        End Using
    End Sub

    <Fact>
    Public Sub MissingPictureIsAskedForAgainOnTheNextLoad()
        Using form As counter = Open(Settings(server & "missing.png"))
            Run(form, "LoadNextPicture")
            Assert.Null(Member(form, "currentPicture"))
            ' The constructor's load and this one each ask, since the failed download left nothing
            ' cached.
            Assert.Equal({server & "missing.png", server & "missing.png"}, requests)
        End Using
    End Sub

    <Fact>
    Public Sub NoPictureWhenPicturesIsEmpty()
        Using form As counter = Open(Settings())
            Assert.Null(Member(form, "currentPicture"))
            Assert.Empty(requests)
        End Using
    End Sub

    <Fact>
    Public Sub HandCursorOverThePicture()
        Using form As counter = Open(Settings())
            ' The test expects (20, 20) to lie over the picture and (200, 20) to lie outside it.
            Run(form, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 20, 20, 0))
            Assert.Same(Cursors.Hand, form.Cursor)
            Run(form, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 200, 20, 0))
            Assert.Same(Cursors.Default, form.Cursor)
        End Using
    End Sub

    <Fact>
    Public Sub ClickOnThePictureOpensImageUrl()
        ' Mono hands a web address to no opener, so ImageURL here names a program that notes it ran.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim opened As String = Path.Combine(folder, "opened")
        Dim settings As howLongInfo = CounterTests.Settings()
        settings.ImageURL = Path.Combine(folder, "page")
        ' The script creates the marker file; chmod makes it executable so opening ImageURL runs
        ' it.
        File.WriteAllText(settings.ImageURL, "#!/bin/sh" & vbLf & "touch '" & opened & "'" & vbLf)
        Process.Start("chmod", "+x " & settings.ImageURL).WaitForExit()
        Using form As counter = Open(settings)
            ' Showing the form and pumping messages gives PointToScreen real screen coordinates
            ' for placing the cursor.
            form.Show()
            Application.DoEvents()
            Cursor.Position = form.PointToScreen(New Point(20, 20))
            Run(form, "OnClick", EventArgs.Empty)
            Dim waited As Integer = 0
            ' Polls up to 100 times at 50 ms, about 5 seconds, because the opened program runs in
            ' its own process.
            While Not File.Exists(opened) AndAlso waited < 100
                Thread.Sleep(50)
                waited += 1
            End While
            Assert.True(File.Exists(opened))
        End Using
    End Sub

End Class

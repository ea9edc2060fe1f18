Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports Xunit

Public Class ValidCodeTests

    ' Keeps the response body that the page sends.
    Private Class Worker
        Inherits SimpleWorkerRequest
        Public ReadOnly Body As New MemoryStream

        Public Sub New(ByVal query As String)
            ' The page is served from the application root, with the current directory as its
            ' physical path, and the query string is passed in unchanged.
            MyBase.New("/", Directory.GetCurrentDirectory(), "ValidCode.aspx", query, TextWriter.Null)
        End Sub

        ''' <summary>
        ''' Response bytes arrive here, and the test reads them back from Body.
        ''' </summary>
        Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
            Body.Write(data, 0, length)
        End Sub
    End Class

    Private Shared Function Serve(ByVal worker As Worker) As HttpContext
        Dim context As New HttpContext(worker)
        ' An in-process session is attached so the handler has somewhere to store the code it
        ' draws.
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("test", New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))

        Call New ValtaLor.Controls.ValidCode().ProcessRequest(context)
        ' Flushing pushes the buffered image through SendResponseFromMemory, so Body is complete
        ' before the test reads it.
        context.Response.Flush()
        Return context
    End Function

    <Theory>
    <InlineData("Sname=reg&color=FFFFFF", "FFFFFF", "regma")>
    <InlineData("Sname=com&color=FFFF00", "FFFF00", "comma")>
    <InlineData("Sname=zzz&color=0000FF", "0000FF", Nothing)>
    <InlineData("color=0000FF", "0000FF", Nothing)>
    <InlineData("Sname=reg", "FFFFFF", "regma")>
    Public Sub SendsThePngAndKeepsTheCodeUnderTheSnamesKey(ByVal query As String, ByVal color As String, ByVal key As String)
        Dim worker As New Worker(query)
        Dim context As HttpContext = Serve(worker)

        Assert.Equal("image/png", context.Response.ContentType)
        Using image As New Bitmap(New MemoryStream(worker.Body.ToArray()))
            Assert.Equal(ImageFormat.Png, image.RawFormat)
            Assert.Equal(New Size(46, 17), image.Size)
            Dim background As Integer = ColorTranslator.FromHtml("#" & color).ToArgb()
            ' The corner pixel must be the requested background; for example, FFFF00 is compared
            ' as opaque yellow.
            Assert.Equal(background, image.GetPixel(0, 0).ToArgb())
            Dim drawn As Boolean = False
            For x As Integer = 0 To image.Width - 1
                For y As Integer = 0 To image.Height - 1
                    If image.GetPixel(x, y).ToArgb() <> background Then drawn = True
                Next
            Next
            Assert.True(drawn, "no character was drawn")
        End Using

        If key Is Nothing Then
            Assert.Equal(0, context.Session.Count)
        Else
            Assert.Equal(1, context.Session.Count)
            ' A code is four characters taken from the digits 1 to 9 and the lowercase letters
            ' other than "o".
            Assert.Matches("^[1-9a-np-z]{4}$", CStr(context.Session(key)))
        End If
    End Sub

    <Fact>
    Public Sub DrawsTheLastCharacterOfTheList()
        Dim codes As String = ""
        ' 200 requests give 800 drawn characters, so "z" should turn up at least once if it can be
        ' chosen.
        For i As Integer = 1 To 200
            codes &= Serve(New Worker("Sname=reg&color=FFFFFF")).Session("regma")
        Next
        Assert.Contains("z", codes)
    End Sub

End Class

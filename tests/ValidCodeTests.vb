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
            MyBase.New("/", Directory.GetCurrentDirectory(), "ValidCode.aspx", query, TextWriter.Null)
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
            Body.Write(data, 0, length)
        End Sub
    End Class

    <Theory>
    <InlineData("reg", "FFFFFF", "regma")>
    <InlineData("com", "FFFF00", "comma")>
    <InlineData("zzz", "0000FF", Nothing)>
    Public Sub SendsThePngAndKeepsTheCodeUnderTheSnamesKey(ByVal sname As String, ByVal color As String, ByVal key As String)
        Dim worker As New Worker("Sname=" & sname & "&color=" & color)
        Dim context As New HttpContext(worker)
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("test", New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))

        Call New ValtaLor.Controls.ValidCode().ProcessRequest(context)
        context.Response.Flush()

        Assert.Equal("image/png", context.Response.ContentType)
        Using image As New Bitmap(New MemoryStream(worker.Body.ToArray()))
            Assert.Equal(ImageFormat.Png, image.RawFormat)
            Assert.Equal(New Size(46, 17), image.Size)
            Dim background As Integer = ColorTranslator.FromHtml("#" & color).ToArgb()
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
            Assert.Matches("^[1-9a-np-z]{4}$", CStr(context.Session(key)))
        End If
    End Sub

End Class

' Serves a four-character verification image. Page_Load gets a random code from RndNum, stores its
' lowercase form in session under a key picked by the Sname request value, then has GetExtraCode
' draw it as a PNG and send that as the whole response. RndNum draws its characters through
' RandomIndex, and getColor supplies a colour for each glyph.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography

Public Class ValidCode
    Inherits System.Web.UI.Page

    Public Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ValidCode As String = ""

        ValidCode = RndNum()

        ' Only "reg" and "com" store the code; any other or missing Sname still returns an image
        ' but keeps nothing in session.
        Select Case Request("Sname")
            Case "reg"
                Session("regma") = LCase(ValidCode)
            Case "com"
                Session("comma") = LCase(ValidCode)
        End Select

        '调用GetExtraCode函数
        GetExtraCode(ValidCode, Request("color"))
    End Sub

    Public Sub GetExtraCode(ByVal ExtraCode As String, ByVal StrColor As String)
        '设置图片内存流
        Dim imageStream As New MemoryStream
        '设置图片的宽度
        Dim ImageWidth As Integer = Int(Len(ExtraCode) * 11.5)
        '设置一个新的图片宽度和高度的画布
        Dim ImageCode = New Bitmap(ImageWidth, 17)
        '创建一个新的画面
        Dim g = Graphics.FromImage(ImageCode)

        Dim CodeFont As New Font("BatangChe", 10)
        Dim CodeBrush As New SolidBrush(Color.White)

        '填充背影颜色
        Try
            CodeBrush.Color = ColorTranslator.FromHtml("#" & StrColor)
        Catch
            ' A missing or non-hex colour leaves the background white.
        End Try
        g.FillRectangle(CodeBrush, New Rectangle(0, 0, ImageWidth, 17))

        CodeBrush.Color = ColorTranslator.FromHtml(getColor())
        ' Each character gets its own colour from getColor, and only the first four characters are
        ' drawn.
        g.DrawString(Mid(ExtraCode, 1, 1), CodeFont, CodeBrush, 3.0F, 1.5F)
        CodeBrush.Color = ColorTranslator.FromHtml(getColor())
        g.DrawString(Mid(ExtraCode, 2, 1), CodeFont, CodeBrush, 12.0F, 1.5F)
        CodeBrush.Color = ColorTranslator.FromHtml(getColor())
        g.DrawString(Mid(ExtraCode, 3, 1), CodeFont, CodeBrush, 21.0F, 1.5F)
        CodeBrush.Color = ColorTranslator.FromHtml(getColor())
        g.DrawString(Mid(ExtraCode, 4, 1), CodeFont, CodeBrush, 30.0F, 1.5F)

        ImageCode.Save(imageStream, ImageFormat.Png)
        ' ClearContent drops any page output already buffered, so the body holds only the PNG
        ' bytes.
        Response.ClearContent()
        Response.ContentType = "image/png"
        Response.BinaryWrite(imageStream.ToArray)
        CodeFont.Dispose()
        CodeBrush.Dispose()
        g.Dispose()
        ImageCode.Dispose()
        imageStream.Close()

    End Sub
    '生成随机的验证码
    Private Function RndNum() As String
        Dim Str As String = "1,2,3,4,5,6,7,8,9,A,B,C,D,E,F,G,H,i,J,K,L,M,N,P,Q,R,S,T,U,W,V,X,Y,Z"
        Dim X As Short
        Dim ResultCode As String = Nothing
        For X = 1 To 10
            ' Every token is one character, so ten draws give ten characters and Substring(5, 4)
            ' returns characters six to nine.
            ResultCode &= Str.Split(",")(RandomIndex(34))
        Next
        Return ResultCode.Substring(5, 4)
    End Function

    Private Function RandomIndex(ByVal max As Integer) As Integer
        Dim buf(3) As Byte
        Dim value As UInteger
        ' Rejection bound so each index is equally likely: for max 34, MaxValue Mod 34 is 17,
        ' so limit is 4294967278 and the top few values are redrawn.
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(max))
        Using rng As New RNGCryptoServiceProvider()
            Do
                rng.GetBytes(buf)
                value = BitConverter.ToUInt32(buf, 0)
            Loop While value >= limit
        End Using
        ' value is below limit, a multiple of max, so each remainder from 0 to max - 1 is equally
        ' likely.
        Return CInt(value Mod CUInt(max))
    End Function

    '设置字符的颜色
    Private Function getColor() As String
        Dim Str(5) As String
        Str(0) = "#FF0000"
        Str(1) = "#0000FF"
        Str(2) = "#FF6600"
        Str(3) = "#000000"
        Str(4) = "#339900"
        Str(5) = "#FF00FF"
        ' Rnd returns values in [0, 1), so Int(6 * Rnd()) lies from 0 to 5; for example 0.9 gives
        ' 5.4, which is index 5.
        Return Str(Int(6 * Rnd()))

    End Function

End Class

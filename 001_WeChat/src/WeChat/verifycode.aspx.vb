' Serves a PNG image of a random arithmetic question and keeps the expected answer in the session
' for VerifyCodeControl to check. Page_Load marks the response uncacheable, records the type and
' the client's spm token, then writes out the stream from CreateVerifyImage. CreateVerifyImage
' takes the question from RndNumber, draws it over a light random background with noise, parses
' that same text for the answer, and warps the picture twice with TwistImage: first horizontally,
' then vertically with opposite amounts.
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Caching

Namespace WeChat
Public Class VerifyCode
    Inherits System.Web.UI.Page

    '圆周率
    Const PI1 As Double = 3.14159265358979
    '圆周率*2
    Const PI2 As Double = 6.28318530717959

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Past expiry dates, no-cache and no-store keep browsers and proxies from reusing an
            ' old image. Buffering lets Clear discard earlier output before the image bytes.
            Response.Buffer = True
            Response.ExpiresAbsolute = DateTime.Now.AddDays(-1)
            Response.Cache.SetExpires(DateTime.Now.AddDays(-1))
            Response.Expires = 0
            Response.CacheControl = "no-cache"
            Response.Cache.SetNoStore()

            ' A typed answer (not "drag"), and the token the client sent, which VerifyCodeControl checks.
            Session("codetype") = "sum" : Session("spm") = Request.QueryString("spm")
            Dim vim As System.IO.MemoryStream
            vim = CreateVerifyImage()

            Response.AddHeader("content-type", "image/png")
            Response.Clear()
            Response.BinaryWrite(vim.ToArray)

            Response.End()
        Catch ex As Threading.ThreadAbortException
            ' Response.End above ends the request this way, after the image is sent.
        Catch ex As Exception
            Response.StatusCode = 500
        End Try
    End Sub

    '获取字符串的长度
    Public Shared Function GetWidth(ByVal txt As String, ByVal font_name As String, ByVal font_size As Integer) As Integer
        ' MeasureString needs a Graphics, so a scratch 10x10 bitmap supplies one.
        ' GenericTypographic leaves out the default padding, and the Single width is rounded to
        ' Integer on return.
        Dim f_size As SizeF = New SizeF
        Dim myPoint = New PointF(0, 0)
        Dim myFormat As New StringFormat(StringFormat.GenericTypographic)
        Using MyFont As Font = New Font(font_name, font_size),
              atmpBit As Bitmap = New Bitmap(10, 10, Imaging.PixelFormat.Format32bppRgb),
              tmpDc As Graphics = Graphics.FromImage(atmpBit)
            f_size = tmpDc.MeasureString(txt, MyFont, myPoint, myFormat)
        End Using
        Return f_size.Width
    End Function

    '创建随机图片
    Public Shared Function CreateVerifyImage() As System.IO.MemoryStream

        Dim vcode As String
        Dim im As System.IO.MemoryStream

        '生成验证码
        vcode = RndNumber()

        Dim font_size As Integer = 15

        '创建图片
        Dim Bmp As Bitmap
        Dim Graph As Graphics
        Dim Brush = Brushes.DimGray
        Dim Brush2 = Brushes.Black
        Dim aFont As Font = New Font("Arial", font_size, FontStyle.Strikeout)

        ' The width is 15 pixels per character less 50. For example, "7 x 3 =  21" has 11
        ' characters and gives 115 by 22 pixels.
        Dim img_width As Integer = Int(Len(vcode)) * font_size - 50
        Bmp = New Bitmap(img_width, 22)

        Dim rndGen As Random = New Random
        Dim ri, gj, bk As Integer
        ' Next(255) gives 0 to 254, and Mod 128 + 128 maps that to 128 to 255, keeping each
        ' channel light behind the black text.
        ri = rndGen.Next(255) Mod 128 + 128
        gj = rndGen.Next(255) Mod 128 + 128
        bk = rndGen.Next(255) Mod 128 + 128
        Graph = Graphics.FromImage(Bmp)
        Using bgBrush As New SolidBrush(Color.FromArgb(ri, gj, bk))
            Graph.FillRectangle(bgBrush, 0, 0, Bmp.Width, Bmp.Height)
        End Using

        'draw line
        Dim k As Integer
        Dim x1, y1, x2, y2 As Single
        Dim nPen As Integer

        ' Three gray lines are drawn between random points. Randomize reseeds VB's Rnd from the
        ' system timer before each one.
        For k = 0 To 2
            Randomize()
            x1 = Bmp.Width * Rnd()
            y1 = Bmp.Height * Rnd()
            x2 = Bmp.Width * Rnd()
            y2 = Bmp.Height * Rnd()
            nPen = 1
            Using linePen As New Pen(Brushes.Gray, nPen)
                Graph.DrawLine(linePen, x1, y1, x2, y2)
            End Using
        Next

        'draw rect
        Dim nRect As Integer = 2
        ' Eleven 2-pixel specks are drawn, each in its own light color.
        For k = 0 To 10
            Randomize()
            x1 = Bmp.Width * Rnd()
            y1 = Bmp.Height * Rnd()
            ri = rndGen.Next(255) Mod 128 + 128
            gj = rndGen.Next(255) Mod 128 + 128
            bk = rndGen.Next(255) Mod 128 + 128
            Using rectPen As New Pen(Color.FromArgb(ri, gj, bk), nRect)
                Graph.DrawRectangle(rectPen, x1, y1, 1, 1)
            End Using
        Next

        'draw string
        x1 = 16 * Rnd() - 6 : y1 = 0

        Dim z As Single
        z = Rnd()
        ' About one image in ten first gets a light blue copy drawn one pixel left and down. Its k
        ' = 0 pass lies under the black text, so only the offset copy shows.
        If z > 0.9 Then
            For k = 1 To 0 Step -1
                Graph.DrawString(vcode, aFont, Brushes.LightBlue, x1 - k, y1 + k)
            Next
        End If
        Graph.DrawString(vcode, aFont, Brush2, x1, y1)

        '转化短语
        Dim parts() As String = Split(vcode, " ")
        Dim rel As Integer
        ' The answer is recomputed from the question text. For example, "7 x 3 =  21" splits into
        ' 7, x, 3, =, an empty part and 21, giving 21. With three or fewer parts, rel stays 0.
        If parts.Length > 3 Then
            If parts(1).ToString = "x" Then
                rel = CInt(parts(0)) * CInt(parts(2))
            ElseIf parts(1).ToString = "+" Then
                rel = CInt(parts(0)) + CInt(parts(2))
            Else
                rel = CInt(parts(0)) - CInt(parts(2))
            End If
        End If

        HttpContext.Current.Session("vcode") = rel.ToString

        '扭曲图片
        Dim bx, by As Single
        ' In the shadow case bx is 0, so both twists have zero amplitude and only copy pixels.
        ' Otherwise the amplitude is under 3 pixels and the phase under 2 radians.
        If z > 0.9 Then
            bx = 0
            by = 2
        Else
            bx = Rnd() * 3
            by = Rnd() * 2
        End If

        ' The drawn image and the first twist are released once the next image is made from them.
        Graph.Dispose()
        ' The first pass shifts rows sideways using -bx and -by. The second shifts columns
        ' vertically using bx and by.
        Dim twisted As Bitmap = TwistImage(Bmp, True, bx * -1, by * -1)
        Bmp.Dispose()
        Bmp = TwistImage(twisted, False, bx, by)
        twisted.Dispose()

        im = New System.IO.MemoryStream
        Bmp.Save(im, System.Drawing.Imaging.ImageFormat.Png)

        Bmp.Dispose()
        aFont.Dispose()
        CreateVerifyImage = im
    End Function

    '生产随机的等式
    Public Shared Function RndNumber() As String

        Dim temp1, temp2 As Integer
        Dim vChar As String = ""

        Dim Rnd As Random = New Random
        temp1 = Rnd.Next(1, 100)
        temp2 = Rnd.Next(1, 100)

        ' Next(1, 3) returns 1 or 2, so only addition or multiplication is chosen, with operands
        ' from 1 to 99.
        Select Case Rnd.Next(1, 3).ToString
            Case "1"
                vChar = temp1.ToString + " + " + temp2.ToString + " =  "
                vChar = vChar & (temp1 + temp2).ToString
            Case "2"
                ' And binds tighter than Or, so the pair is kept only when one factor is below 10
                ' and the other is not exactly 10. Pairs such as 25 x 40 or 10 x 5 get new factors
                ' from 1 to 9.
                If (temp1 > 10) And (temp2 < 10) Or (temp1 < 10) And (temp2 > 10) Or (temp1 < 10) And (temp2 < 10) Then
                    vChar = temp1.ToString + " x " + temp2.ToString + " =  "
                    vChar = vChar & (temp1 * temp2).ToString
                Else
                    Dim temp3 As Integer
                    Dim temp4 As Integer
                    temp3 = Rnd.Next(1, 10)
                    temp4 = Rnd.Next(1, 10)
                    vChar = temp3.ToString + " x " + temp4.ToString + " =  "
                    vChar = vChar & (temp3 * temp4).ToString
                End If

        End Select

        RndNumber = vChar
    End Function


    '生成随机字符
    Public Shared Function RndChar(ByVal VcodeNum As Integer) As String
        Dim vChar As String = "1,2,3,4,5,6,7,8,9,A,B,C,D,E,F,G,H,J,K,L,M,N,P,Q,R,S,T,U,W,X,Y,Z"
        Dim ArrChar() As String = Split(vChar, ",")
        vChar = ""
        Dim i As Integer
        ' Each of four passes reseeds Rnd and appends the entry whose index is 25 * Rnd(),
        ' rounded.
        For i = 0 To 3
            Randomize()
            vChar = vChar & ArrChar(25 * Rnd())
        Next
        RndChar = vChar
    End Function

    '*******************************************************************     
    ' 函数名称：TwistImage    
    ' 函数作用：正弦波扭曲图片    
    ' 参数：srcBmp　　Bitmap格式的原始图片   
    ' 参数：bXDir　　扭曲方向，True横向, false纵向   
    ' 参数：dMultValue　　波形的幅度倍数，越大扭曲的程序越高，一般为3   
    ' 参数：dPhase　　波形的起始相位，取值区间[0-2*PI)  
    '*******************************************************************   
    Public Shared Function TwistImage(ByVal srcBmp As Bitmap, ByVal bXDir As Boolean, ByVal dMultValue As Double, ByVal dPhase As Double) As Bitmap

        ' Each source pixel is copied to a shifted spot in a same-sized bitmap. Pixels shifted
        ' outside are dropped, and unwritten spots keep the new bitmap's initial pixels.
        Dim destBmp As New Bitmap(srcBmp.Width, srcBmp.Height)

        Dim dBaseAxisLen As Double    ' 基准线Y坐标  
        ' One full sine period spans the height for horizontal twists and the width for vertical
        ' ones.
        If bXDir Then
            dBaseAxisLen = destBmp.Height
        Else
            dBaseAxisLen = destBmp.Width
        End If

        Dim i As Integer, j As Integer
        Dim dx As Integer ' 像素点X轴新位置   
        Dim dy As Integer ' 像素点Y轴新位置  

        Dim dy1 As Double ' 行纬度   
        Dim dForceValue As Double ' 用于计算Sin值时的中间变量   
        For i = 0 To destBmp.Width - 1
            For j = 0 To destBmp.Height - 1
                ' 计算正弦波弯曲   
                dForceValue = 0.0

                If bXDir Then
                    dForceValue = PI2 * CDbl(j) / dBaseAxisLen
                Else
                    dForceValue = PI2 * CDbl(i) / dBaseAxisLen
                End If

                dForceValue += dPhase
                dy1 = Math.Sin(dForceValue)
                ' 取得当前点的颜色   
                Dim color As Color = srcBmp.GetPixel(i, j)
                dx = 0
                dy = 0
                If bXDir Then
                    ' CInt rounds the offset. For example, with height 22, row 5, phase 0 and
                    ' amplitude 3, Sin(2π·5/22) ≈ 0.99, which moves the pixel 3 to the right.
                    dx = i + CInt((dy1 * dMultValue))
                    dy = j
                Else
                    dx = i
                    dy = j + CInt((dy1 * dMultValue))
                End If

                If dx >= 0 And dx < destBmp.Width And dy >= 0 And dy < destBmp.Height Then
                    destBmp.SetPixel(dx, dy, color)
                End If

            Next j
        Next i
        Return destBmp
    End Function

End Class
End Namespace

Option Strict On
Imports System.Web.HttpContext
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Web.UI.Control
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Threading.Thread
Imports System.ComponentModel

''' <summary>
''' Composite control that shows a generated GIF with a textbox and a refresh button. The expected
''' word is kept in session state under "CaptchaText": CreateCaptchaWord writes it and Verify takes
''' it out. Each session has one image file, which every regeneration overwrites.
''' </summary>
<DefaultProperty("Text"), _
    System.Web.UI.ToolboxData("<{0}:CaptchaTurk runat=server></{0}:CaptchaTurk>")> _
   Public Class CaptchaTurk
    Inherits System.Web.UI.WebControls.CompositeControl

    Dim txt As TextBox
    Dim img As System.Web.UI.WebControls.Image
    Dim hypTorvonix As HyperLink
    Dim btn As Button
    ''' <summary>
    ''' These pixel sizes set both the Bitmap that is drawn and the size of the rendered Image
    ''' control. CreateCaptchaWord needs imgHeight of at least 22 so that its random Y range stays
    ''' valid.
    ''' </summary>
    Dim imgWidth As Integer = 250
    Dim imgHeight As Integer = 40
    Dim _ImageBackColor As Color = Color.White
    ''' <summary>
    ''' Holds the most recently generated word. The value that is checked is the copy in session,
    ''' not this field.
    ''' </summary>
    Dim _CaptchaText As String = String.Empty
    Dim _verify As Boolean = False
    ''' <summary>
    ''' Added after the session ID to build the per-session file name, both on disk and in the image
    ''' URL.
    ''' </summary>
    Dim _chaptchaFileName As String = "ChaptchaTurk.gif"

    Dim _ImageHatchBrushStyle As HatchStyle = HatchStyle.Cross
    Dim _ImageHatchBrushForeColor As Color = Color.Gray
    Dim _ImageHatchBrushBackColor As Color = Color.WhiteSmoke
    Dim _RefrehButtonStyle As String = String.Empty
    Dim _ConfirmTextboxStyle As String = String.Empty
#Region "Properties"

    <Category("Appearance"), Browsable(True), Description("Captcha imaji arkaplan rengi")> _
    Public Property ImageBackColor() As Color
        Get
            Return _ImageBackColor
        End Get
        Set(ByVal Value As Color)
            _ImageBackColor = Value
        End Set
    End Property

    <Description("Captcha imaji zemin karalama stili"), Category("Appearance"), Browsable(True)> _
    Public Property ImageHatchBrushStyle() As HatchStyle
        Get
            Return _ImageHatchBrushStyle
        End Get
        Set(ByVal Value As HatchStyle)
            _ImageHatchBrushStyle = Value
        End Set
    End Property

    <Category("Appearance"), Description("Captcha imaji zemin karalama stil rengi"), Browsable(True)> _
            Public Property ImageHatchBrushForeColor() As Color
        Get
            Return _ImageHatchBrushForeColor
        End Get
        Set(ByVal Value As Color)
            _ImageHatchBrushForeColor = Value
        End Set
    End Property
    <Category("Appearance"), Browsable(True), Description("Captcha imaji zemin karalama arkaplan rengi")> _
    Public Property ImageHatchBrushBackColor() As Color
        Get
            Return _ImageHatchBrushBackColor
        End Get
        Set(ByVal Value As Color)
            _ImageHatchBrushBackColor = Value
        End Set
    End Property
    <Browsable(True), Category("Appearance"), Description("Yenile butonu CSS")> _
    Public Property RefrehButtonStyle() As String
        Get
            Return _RefrehButtonStyle
        End Get
        Set(ByVal Value As String)
            _RefrehButtonStyle = Value
        End Set
    End Property
    <Browsable(True), Category("Appearance"), Description("Onay textbox CSS")> _
     Public Property ConfirmTextboxStyle() As String
        Get
            Return _ConfirmTextboxStyle
        End Get
        Set(ByVal Value As String)
            _ConfirmTextboxStyle = Value
        End Set
    End Property

    <Localizable(True), DefaultValue(""), Bindable(True), _
            Category("Appearance")> _
            Public Property [Text]() As String
        Get
            ' Values are kept in ViewState so they survive postbacks. An unset key gives Nothing,
            ' which the getter turns into an empty string.
            Dim s As String = _
                 CStr(ViewState("Text"))
            If s Is Nothing Then
                Return String.Empty
            Else
                Return s
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("Text") = Value
        End Set
    End Property


#End Region
    ''' <summary>
    ''' Lays the children out in a three-row table: the image across two columns, then the textbox
    ''' beside the button, then the link centred across both columns.
    ''' </summary>
    Protected Overrides Sub RenderContents(ByVal writer As System.Web.UI.HtmlTextWriter)
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Table)
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Tr)
        ' AddAttribute is attached to the next tag that is opened, so this colspan goes on the Td
        ' below and not on the Tr.
        writer.AddAttribute(System.Web.UI.HtmlTextWriterAttribute.Colspan, "2", False)
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Td)
        img.RenderControl(writer)
        writer.RenderEndTag()
        writer.RenderEndTag()
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Tr)
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Td)
        txt.RenderControl(writer)
        writer.RenderEndTag()
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Td)
        btn.RenderControl(writer)
        writer.RenderEndTag()
        writer.RenderEndTag()
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Tr)
        writer.AddAttribute(System.Web.UI.HtmlTextWriterAttribute.Align, "center", False)
        writer.AddAttribute(System.Web.UI.HtmlTextWriterAttribute.Colspan, "2", False)
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Td)
        hypTorvonix.RenderControl(writer)
        writer.RenderEndTag()
        writer.RenderEndTag()
        writer.RenderEndTag()

    End Sub
    ''' <summary>
    ''' The CSS class properties are read only here. Setting them after the child controls exist
    ''' does not change the controls already built.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Me.Controls.Clear()
        Dim rdm As Random = New Random
        hypTorvonix = New HyperLink()
        hypTorvonix.ID = "hypTorvonix"
        hypTorvonix.Text = "CaptchaTurk"
        hypTorvonix.Font.Name = "Tahoma"
        hypTorvonix.Attributes.Add("style", "color:#000000;text-decoration:none")
        hypTorvonix.Font.Size = 8
        hypTorvonix.Target = "_blank"
        hypTorvonix.NavigateUrl = "http://www.captcha-vendor.example"

        txt = New TextBox()
        txt.ID = "txtCaptchaTurk"
        If _ConfirmTextboxStyle <> String.Empty Then
            txt.CssClass = _ConfirmTextboxStyle

        End If

        img = New System.Web.UI.WebControls.Image()
        img.ID = "imgCaptchaTurk"
        img.EnableViewState = True
        img.Width = Unit.Pixel(imgWidth)
        img.Height = Unit.Pixel(imgHeight)
        ' The random dumid query value (1001 to 9998) changes the URL on each build, so the
        ' browser fetches the overwritten GIF again instead of showing a cached one.
        img.ImageUrl = "~/images/capt/" & Current.Session.SessionID & _chaptchaFileName & "?dumid=" & rdm.Next(1001, 9999)


        btn = New Button()
        btn.ID = "btnCaptchaTurk"

        btn.Text = "Yenile"
        If _RefrehButtonStyle <> String.Empty Then
            btn.CssClass = _RefrehButtonStyle
        End If

        ' The refresh button only makes a new word and image. It does not check the textbox.
        AddHandler btn.Click, AddressOf btn_Click
        Me.Controls.Add(txt)
        Me.Controls.Add(img)
        Me.Controls.Add(btn)
        Me.Controls.Add(hypTorvonix)
        MyBase.CreateChildControls()

    End Sub

    Private Sub CreateCaptchaWord()

        Dim s_Filepath As String
        ' This must resolve to the same folder as the "~/images/capt/" URL used in
        ' CreateChildControls, or the page will show a stale or missing image.
        s_Filepath = Current.Server.MapPath(Current.Request.ApplicationPath)
        s_Filepath = s_Filepath & "/images/capt/"

        'resim nesnes oluturuldu.
        Dim img As Bitmap = New Bitmap(imgWidth, imgHeight, PixelFormat.Format24bppRgb)

        'resim iin yazlar seiliyor.

        _CaptchaText = getRandomCaptchaWord()
        ' The word is stored before any drawing. If drawing or saving fails, the session still
        ' expects the new word.
        Current.Session("CaptchaText") = _CaptchaText
        Dim gr As Graphics
        Dim HatchBrsh As HatchBrush
        Dim rdm As Random = New Random
        Dim matx As Matrix = New Matrix()
        Dim n As Integer, EllipseHeight As Integer, EllipseWidth As Integer
        Dim CoordinateX As Integer, CoordinateY As Integer
        'Daha nceden yaplm olan resim silinip yenileniyor.

        gr = Graphics.FromImage(img)
        gr.TextRenderingHint = TextRenderingHint.AntiAlias
        gr.Clear(Me._ImageBackColor)

        'Kenarlk izgileri eklenmektedir.
        gr.DrawRectangle(System.Drawing.Pens.White, 3, 3, imgWidth - 3, imgHeight - 3)
        gr.DrawRectangle(System.Drawing.Pens.Black, 1, 1, imgWidth - 2, imgHeight - 2)

        HatchBrsh = New HatchBrush( _
       Me._ImageHatchBrushStyle, Me._ImageHatchBrushForeColor, _
       Me._ImageHatchBrushBackColor)

        'Geni, yksekliin buyukluu neyse en byk taraf karlatrlarak ellipsin byklne karar veriliir.
        Dim MaxDiam As Integer = Math.Max(imgWidth - 10, imgHeight - 10)
        ' Runs 101 times. With a 250x40 image, MaxDiam is 240, so ellipses are 2 to 23 wide and 5
        ' to 19 high, at X 2 to 229 and Y 2 to 19.
        For n = 0 To 100

            'Basamak sayilarinin Integer blmleri deiiyor. Genilik deeri, yksekliin buyukluune eit olmayacak.
            CoordinateX = rdm.Next(2, imgWidth - 20)
            ' Random.Next throws when its upper bound is below 2, which happens if imgHeight is
            ' under 22.
            CoordinateY = rdm.Next(2, imgHeight - 20)
            EllipseWidth = rdm.Next(2, CInt(MaxDiam / 10))
            EllipseHeight = rdm.Next(5, CInt(MaxDiam / 12))
            gr.FillEllipse(HatchBrsh, CoordinateX, CoordinateY, EllipseWidth, EllipseHeight)
        Next

        ' Each character is drawn twice, italic and then bold, slightly apart. For example, when
        ' n=2 the italic glyph goes at (60, 16) and the bold one at (60.5, 16.8).
        Dim italicFont As Font = New Font("Arial Tr", 14, FontStyle.Italic)
        Dim boldFont As Font = New Font("Tahoma Tr", 15, FontStyle.Bold)
        'Yazlmas iin karakterlerin donmas.
        For n = 0 To Len(_CaptchaText) - 1

            ' Without this reset, each character's rotation would pile up on top of the earlier
            ' ones.
            matx.Reset()

            ' matris verisi yazdrlacaklar kadar sayda yenileniyor.
            ' girilecek deerler elipslerden sonra gelecek donum olduunuan karakterler iin belirlenir.
            matx.RotateAt(rdm.Next(-30, 0), New PointF(CSng(imgWidth * (0.12 * n)), CSng(imgHeight * (0.5))))
            '.5 take elipsin uzerine denk geliyor.
            gr.Transform = matx

            'Karakterler yazorunun matrisin beynin aa ve  yukarsna gnderiliyor.
            gr.DrawString(_CaptchaText(n), italicFont, SystemBrushes.MenuText, CSng(imgWidth * (0.12 * n)), CSng(imgHeight * (0.4)))
            'x tarafndan yazlmakta olan karakterlerin yerlerine gre belirlenir.
            gr.DrawString(_CaptchaText(n), boldFont, SystemBrushes.MenuText, CSng(imgWidth * (0.121 * n)), CSng(imgHeight * (0.42)))
            gr.ResetTransform()
        Next

        ' Save replaces the session's earlier GIF. The Finally block frees the GDI objects even
        ' when saving fails.
        Try
            img.Save(s_Filepath & Current.Session.SessionID & _chaptchaFileName, ImageFormat.Gif)
        Finally
            gr.Dispose()
            img.Dispose()
            HatchBrsh.Dispose()
            matx.Dispose()
            italicFont.Dispose()
            boldFont.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Picks one line of the word file with equal chance per line. It reads the file twice: first
    ''' to count the lines, then to read up to the chosen one.
    ''' </summary>
    Private Function getRandomCaptchaWord() As String
        Dim s_Filepath As String
        s_Filepath = Current.Server.MapPath(Current.Request.ApplicationPath)
        s_Filepath = s_Filepath & "/App_Data/Kelimeler.txt"
        Dim LineCount As Integer = 0
        Dim readcount As Integer = 0
        Dim _result As String = String.Empty

        Dim objReader As System.IO.StreamReader
        Dim RandomLine As Integer
        'Satr sayisi oku
        LineCount = 0
        readcount = 0
        objReader = System.IO.File.OpenText(s_Filepath)
        While objReader.ReadLine() IsNot Nothing
            LineCount = LineCount + 1
        End While
        objReader.Close()

        ' The file is opened again because the first reader has already reached the end.
        objReader = System.IO.File.OpenText(s_Filepath)
        'Satir deikeni .Next ile tretilen rastgele deerler atanyor.
        RandomLine = NextRandom(1, LineCount + 1)

        ' This keeps the last line read. For RandomLine 3 it reads three lines and returns the
        ' third. An empty file gives NextRandom(1, 1), which returns 1, so one ReadLine runs and
        ' returns Nothing.
        While readcount < RandomLine
            readcount = readcount + 1
            _result = objReader.ReadLine
        End While
        objReader.Close()
        Return _result


    End Function
    ''' <summary>
    ''' Returns a value from minValue up to but not including maxValue, using 8 cryptographic random
    ''' bytes. For example, with (1, 6) the range is 5, so value Mod 5 is 0 to 4 and the result is 1
    ''' to 5.
    ''' </summary>
    Private Shared Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If minValue > maxValue Then Throw New System.ArgumentOutOfRangeException("minValue")
        ' Returning early here also prevents a Mod by zero below.
        If minValue = maxValue Then Return minValue
        ' The range is computed as a Long so that a span wider than Integer, such as from
        ' Integer.MinValue to Integer.MaxValue, does not overflow.
        Dim range As Long = CLng(maxValue) - CLng(minValue)
        Dim bytes(7) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Dim value As ULong = System.BitConverter.ToUInt64(bytes, 0)
        Return CInt(CLng(minValue) + CLng(value Mod CULng(range)))
    End Function
    ''' <summary>
    ''' A new image is made only on the first GET. On postbacks the earlier file and session word
    ''' stay until Verify, RefreshImage or the button makes new ones.
    ''' </summary>
    Private Sub CaptchaTurk_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            CreateCaptchaWord()
        End If
    End Sub
    ''' <summary>
    ''' The stored word is removed before the comparison, so each word can be checked only once. A
    ''' missing session value always fails. Both sides are trimmed before they are compared.
    ''' </summary>
    Public Function Verify() As Boolean
        Dim stored As Object = Current.Session("CaptchaText")
        Current.Session.Remove("CaptchaText")
        If stored Is Nothing Then
            _verify = False
        Else
            Dim st As String = stored.ToString.Trim
            If st = txt.Text.Trim Then
                _verify = True
            Else
                _verify = False
            End If
        End If
        ' A new word is generated whether or not the check passed, so the next render always shows
        ' a new challenge.
        CreateCaptchaWord()
        Return _verify

    End Function
    ''' <summary>
    ''' Lets the page force a new word and image without checking any input.
    ''' </summary>
    Public Sub RefreshImage()
        CreateCaptchaWord()

    End Sub
    Private Sub btn_Click(ByVal source As Object, ByVal e As System.EventArgs)


        CreateCaptchaWord()

    End Sub
End Class

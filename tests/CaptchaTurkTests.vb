' The control's jobs, through the example page as a browser would use it.
Public Class CaptchaTurkTests
    Implements IClassFixture(Of SiteFixture)

    ''' <summary>
    ''' Starts with a cookie-keeping client, so the session cookie from the first GET goes with
    ''' every later post and picture fetch; one test swaps it for a client without cookies.
    ''' </summary>
    Private Client As HttpClient

    Public Sub New(ByVal site As SiteFixture)
        Client = New HttpClient() With {.BaseAddress = New Uri(site.Url)}
    End Sub

    ''' <summary>
    ''' Blocks on the request and throws on any non-success status, so a failed page or picture load
    ''' ends the test at that point.
    ''' </summary>
    Private Shared Function Content(ByVal response As Task(Of HttpResponseMessage)) As HttpContent
        Return response.Result.EnsureSuccessStatusCode().Content
    End Function

    Private Function GetText(ByVal url As String) As String
        Return Content(Client.GetAsync(url)).ReadAsStringAsync().Result
    End Function

    ' The picture that the page shows.
    Private Function Picture(ByVal page As String) As Byte()
        ' Takes the first images/capt src in the page, relative to BaseAddress; tests reuse the
        ' old page's URL after a post, so differing bytes mean the file behind that same URL was
        ' redrawn.
        Return Content(Client.GetAsync(Regex.Match(page, "src=""(images/capt/[^""]+)""").Groups(1).Value)).ReadAsByteArrayAsync().Result
    End Function

    ' Posts the page's form back, with its hidden fields and the given name/value pairs.
    Private Function Post(ByVal page As String, ByVal ParamArray fields() As String) As String
        ' Carries the page's double-underscore hidden fields, such as the view state, back with
        ' the post.
        Dim form = Regex.Matches(page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        ' The fields must come as name, value pairs, so their count must be even.
        For i = 0 To fields.Length - 1 Step 2
            ' A given pair overwrites any hidden field of the same name.
            form(fields(i)) = fields(i + 1)
        Next
        Return Content(Client.PostAsync("Default.aspx", New FormUrlEncodedContent(form))).ReadAsStringAsync().Result
    End Function

    Private Function Check(ByVal page As String, ByVal answer As String) As String
        ' Sending the button's name and caption raises its click, which writes Verify()'s result
        ' into lblResult; the match yields "True", "False", or empty if the span is absent.
        Return Regex.Match(Post(page, "Captcha1$txtCaptchaTurk", answer, "btnCheck", "Kontrol et"), "<span id=""lblResult"">(\w*)</span>").Groups(1).Value
    End Function

    <Fact>
    Public Sub ShowsPictureAnswerBoxRefreshButtonAndLink()
        Dim page = GetText("/")
        Assert.Matches("<img id=""Captcha1_imgCaptchaTurk"" src=""images/capt/[0-9A-Za-z]+ChaptchaTurk.gif\?dumid=\d{4}"" style=""height:40px;width:250px;""", page)
        Assert.Contains("name=""Captcha1$txtCaptchaTurk"" id=""Captcha1_txtCaptchaTurk"" class=""captcha-input""", page)
        Assert.Contains("value=""Yenile"" id=""Captcha1_btnCaptchaTurk"" class=""captcha-refresh""", page)
        Assert.Matches("<a id=""Captcha1_hypTorvonix"" [^>]*>CaptchaTurk</a>", page)
    End Sub

    <Fact>
    Public Sub FirstLoadDrawsA250By40Gif()
        Dim gif = Picture(GetText("/"))
        ' A GIF starts with "GIF" and three version bytes, then width and height as little-endian
        ' 16-bit values at offsets 6 and 8.
        Assert.Equal("GIF", Text.Encoding.ASCII.GetString(gif, 0, 3))
        Assert.Equal(250, BitConverter.ToUInt16(gif, 6))
        Assert.Equal(40, BitConverter.ToUInt16(gif, 8))
    End Sub

    <Fact>
    Public Sub RightAnswerVerifiesAndDrawsANewPicture()
        Dim page = GetText("/")
        Dim before = Picture(page)
        ' The spaces around the word still give True, so the answer is compared without them.
        Assert.Equal("True", Check(page, " " & SiteFixture.Word & " "))
        Assert.NotEqual(before, Picture(page))
    End Sub

    <Fact>
    Public Sub WrongOrEmptyAnswerFails()
        Assert.Equal("False", Check(GetText("/"), "yanlis"))
        Assert.Equal("False", Check(GetText("/"), ""))
    End Sub

    <Fact>
    Public Sub CheckWithNoWordInTheSessionFails()
        Dim page = GetText("/")
        ' The new client sends no cookie, so the post reaches a session that has no word stored.
        Client = New HttpClient(New HttpClientHandler() With {.UseCookies = False}) With {.BaseAddress = Client.BaseAddress}
        Assert.Equal("False", Check(page, SiteFixture.Word))
    End Sub

    <Fact>
    Public Sub RefreshButtonDrawsANewPicture()
        Dim page = GetText("/")
        Dim before = Picture(page)
        ' Posting the refresh button's name and caption should redraw the picture behind the same
        ' URL.
        Post(page, "Captcha1$btnCaptchaTurk", "Yenile")
        Assert.NotEqual(before, Picture(page))
    End Sub

    <Fact>
    Public Sub AnotherVisitorLeavesThePictureAlone()
        Dim page = GetText("/")
        Dim before = Picture(page)
        ' This client keeps its own cookies and so gets its own session; its page load must leave
        ' the first visitor's picture unchanged.
        Using other As New HttpClient() With {.BaseAddress = Client.BaseAddress}
            other.GetStringAsync("/").Wait()
        End Using
        Assert.Equal(before, Picture(page))
    End Sub
End Class

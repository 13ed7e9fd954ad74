''' <summary>
''' Drives the running site (./start.sh) over HTTP as a browser does: a GET of the page, then posts
''' back of its hidden fields. One class, so the tests run one after another on the site's photos.
''' </summary>
Public Class PhonebookTests
    ''' <summary>
    ''' Each test starts from Search, which fetches a fresh Default.aspx and posts it back with the
    ''' first-name box and Search button set. It then hands the response to Click for grid events
    ''' and reads the result with Rows, Names and Photo. Because PostBack resends every hidden input
    ''' of the page it is given, a chain such as Click(Click(page, a), b) carries the grid's sort,
    ''' page and selection state forward. Served requests a photo path to see whether the site still
    ''' has that file. Every call blocks on .Result.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    ''' <summary>
    ''' Hidden inputs are found only when their attributes come in the order type, name, id, value,
    ''' and their values are HTML-decoded before being resent. The values then go in as name/value
    ''' pairs that override hidden fields of the same name, so their count must be even. A
    ''' non-success status throws.
    ''' </summary>
    Private Shared Function PostBack(page As String, ParamArray values As String()) As String
        Dim form As New Dictionary(Of String, String)
        For Each field As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(field.Groups(1).Value) = WebUtility.HtmlDecode(field.Groups(2).Value)
        Next
        For i = 0 To values.Length - 1 Step 2
            form(values(i)) = values(i + 1)
        Next
        Dim response As HttpResponseMessage = Client.PostAsync("Default.aspx", New FormUrlEncodedContent(form)).Result
        response.EnsureSuccessStatusCode()
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Search(name As String, ParamArray options As String()) As String
        ' Options are appended after the search fields, so Search("berg", "CheckBox1", "on") posts
        ' the box as checked, and each call starts from a new GET with no earlier state.
        Return PostBack(Client.GetStringAsync("Default.aspx").Result, {"tbFirst", name, "btnSearch", "Search"}.Concat(options).ToArray())
    End Function

    ''' <summary>Posts what a click on a header, a pager link or a row posts.</summary>
    Private Shared Function Click(page As String, argument As String) As String
        ' The argument is the grid's event string, e.g. "Sort$UserName", "Page$2" or "Select$0",
        ' where the Select index counts rows on the current page.
        Return PostBack(page, "__EVENTTARGET", "gvPerson", "__EVENTARGUMENT", argument)
    End Function

    ''' <summary>The grid's rows, each as its cells joined by "|".</summary>
    Private Shared Function Rows(page As String) As String()
        ' Only tr tags carrying an onclick attribute count, and only bare td cells, taken raw
        ' without HTML decoding; cells aberg, 030 5550101, 101, 0170 5550101 give "aberg|030
        ' 5550101|101|0170 5550101".
        Return Regex.Matches(page, "<tr[^>]*onclick[^>]*>(.*?)</tr>", RegexOptions.Singleline).Select(
            Function(row) String.Join("|", Regex.Matches(row.Groups(1).Value, "<td>(.*?)</td>").Select(Function(cell) cell.Groups(1).Value))).ToArray()
    End Function

    Private Shared Function Names(page As String) As String()
        Return Rows(page).Select(Function(row) row.Split("|"c)(0)).ToArray()
    End Function

    Private Shared Function Photo(page As String) As String
        ' Nothing when no image1 tag with a src follows; the tests treat that as a hidden photo.
        Dim image As Match = Regex.Match(page, "<img id=""image1"" src=""([^""]+)""")
        Return If(image.Success, WebUtility.HtmlDecode(image.Groups(1).Value), Nothing)
    End Function

    Private Shared Function Served(path As String) As Byte()
        Dim response As HttpResponseMessage = Client.GetAsync(path).Result
        ' Gives Nothing instead of throwing on any failing status, so Assert.Null can check that a
        ' file is gone.
        Return If(response.IsSuccessStatusCode, response.Content.ReadAsByteArrayAsync().Result, Nothing)
    End Function

    <Fact>
    Public Sub SearchListsTheMatchingPeopleAndHidesTheOptions()
        Dim page As String = Search("berg")
        ' Ten names fill the first page; mberg and nberg come on page two in PageTwoShowsTheRest.
        Assert.Equal({"aberg", "bberg", "cberg", "dberg", "eberg", "Gina Berg", "Hans Berg/Sales", "jberg", "kberg", "lberg"}, Names(page))
        Assert.Equal("aberg|030 5550101|101|0170 5550101", Rows(page)(0))
        Assert.DoesNotContain("cbShowAll", page)
    End Sub

    <Fact>
    Public Sub CheckBox1ShowsMailInsteadOfIpPhoneAndMobile()
        Assert.Equal("aberg|030 5550101|anna.berg@example.com", Rows(Search("berg", "CheckBox1", "on"))(0))
    End Sub

    <Fact>
    Public Sub PageTwoShowsTheRest()
        Assert.Equal({"mberg", "nberg"}, Names(Click(Search("berg"), "Page$2")))
    End Sub

    <Fact>
    Public Sub HeaderSortsAgainReversesAndAnotherStartsAscending()
        ' The first UserName click already puts nberg first and a second puts aberg back.
        ' Telephone clicked once from that page starts ascending with aberg; clicked twice, it
        ' puts dberg first.
        Dim descending As String = Click(Search("berg"), "Sort$UserName")
        Assert.Equal("nberg", Names(descending)(0))
        Assert.Equal("aberg", Names(Click(descending, "Sort$UserName"))(0))
        Assert.Equal("dberg", Names(Click(Click(descending, "Sort$Telephone"), "Sort$Telephone"))(0))
        Assert.Equal("aberg", Names(Click(descending, "Sort$Telephone"))(0))
    End Sub

    <Fact>
    Public Sub RowClickShowsThePhoto()
        Dim shown As String = Photo(Click(Search("berg"), "Select$0"))
        Assert.Equal("aberg.jpg", shown)
        ' FF D8 opens every JPEG file.
        Assert.Equal(New Byte() {&HFF, &HD8}, Served(shown).Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub AboutOpens()
        Assert.Contains("searches the company directory", Client.GetStringAsync("About.aspx").Result)
    End Sub

    <Fact>
    Public Sub NumbersShowEmptyOrNotANumberAndPeopleWithoutAnyAreLeftOutUnlessShowAll()
        Dim listed As String() = Rows(Search("berg"))
        ' A non-numeric telephone shows as "Not a number" and missing numbers as "Empty". fberg
        ' has no numbers at all, so it is listed only with cbShowAll on.
        Assert.Contains("dberg|Not a number|104|0170 5550104", listed)
        Assert.Contains("eberg|030 5550105|Empty|Empty", listed)
        Assert.Equal({"ofrank|Empty|12345|Empty"}, Rows(Search("frank")))
        Assert.Equal({"fberg|Empty|Empty|Empty", "ofrank|Empty|12345|Empty"}, Rows(Search("frank", "cbShowAll", "on")))
    End Sub

    <Fact>
    Public Sub StarInTheNameMatchesLiterally()
        ' Only jkraft is expected, so the star is not taken as a wildcard.
        Assert.Equal({"jkraft"}, Names(Search("jo*n")))
    End Sub

    <Fact>
    Public Sub NoMatchBindsNothingAndKeepsTheOptions()
        Dim page As String = Search("zzz")
        Assert.Empty(Rows(page))
        Assert.Contains("cbShowAll", page)
    End Sub

    <Fact>
    Public Sub PhotoFallsBackToTheDisplayNameAndIsHiddenWithoutOneOrForAPath()
        Dim page As String = Search("berg")
        ' Index 5 is "Gina Berg", whose photo is named after the display name. cberg at 2 has
        ' none, and "Hans Berg/Sales" at 6 has a slash, so both show no photo.
        Dim shown As String = Photo(Click(page, "Select$5"))
        Assert.Equal("Gina Berg.jpg", shown)
        Assert.NotNull(Served(shown))
        Assert.Null(Photo(Click(page, "Select$2")))
        Assert.Null(Photo(Click(page, "Select$6")))
        Assert.NotNull(Served(Photo(Click(Search("sean"), "Select$0"))))
    End Sub

    <Fact>
    Public Sub NewSearchDeletesEarlierPhotos()
        Dim shown As String = Photo(Click(Search("berg"), "Select$0"))
        Assert.NotNull(Served(shown))
        ' A new search alone must remove the file served just before.
        Search("berg")
        Assert.Null(Served(shown))
    End Sub

    <Fact>
    Public Sub PageChangeHidesThePhoto()
        Dim selected As String = Click(Search("berg"), "Select$0")
        Assert.NotNull(Photo(selected))
        ' The page change is posted from the page with the selection, so the photo it showed must
        ' go.
        Assert.Null(Photo(Click(selected, "Page$2")))
    End Sub
End Class

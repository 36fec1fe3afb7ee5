''' <summary>
''' Calls the served Registration.asmx and Query.asmx over SOAP; Query's searches reach the
''' stand-in search service and the pages of stubs/GoogleSearch/Pages.xml.
''' </summary>
Public Class ResearchLibraryTests
    ''' <summary>
    ''' This is the base that Registration's paths must carry; it is the same host and port that
    ''' CallService posts to.
    ''' </summary>
    Private Const App As String = "http://127.0.0.1:8080/GoogleResearchLibraryVBNet/"

    ''' <summary>
    ''' The Range of Query's answer.
    ''' </summary>
    Private Shared Function Query(ByVal queryXml As String) As XElement
        ' The answer string is parsed again, and Single fails the test unless exactly one Range
        ' element is present.
        Return Named(XElement.Parse(CallService("GoogleResearchLibraryVBNet/Query.asmx", "Query", "queryXml", queryXml)), "Range").Single()
    End Function

    Private Shared Function Headings(ByVal range As XElement) As String()
        ' The text of each Heading's first child element, which the tests compare with page
        ' titles.
        Return Named(range, "Heading").Select(Function(heading) heading.Elements().First().Value).ToArray()
    End Function

    <Fact>
    Public Sub RegistrationGivesTheServicePaths()
        ' An empty registrationXml is enough; the answer names three paths, each under App.
        Dim response As XElement = XElement.Parse(CallService("GoogleResearchLibraryVBNet/Registration.asmx", "Registration", "registrationXml", ""))
        Assert.Equal({App & "Query.asmx", App & "Registration.asmx", App & "about.asmx"}, _
                     {"QueryPath", "RegistrationPath", "AboutPath"}.Select(Function(name) Named(response, name).Single().Value))
    End Sub

    <Fact>
    Public Sub QueryGivesAHeadingForEachMatchingPage()
        ' Upper-case WEB still matches, because the search service compares words while ignoring
        ' case.
        Dim range As XElement = Query(QueryPacket("WEB", "Microsoft Word"))
        ' Count stays 10 even though only five pages match; TotalAvailable carries the number of
        ' matches.
        Assert.Equal({"1", "10", "5"}, {"StartAt", "Count", "TotalAvailable"}.Select(Function(name) Named(range, name).Single().Value))
        Assert.Equal({"Mono: cross platform .NET", "nginx web server", "SOAP specifications", "Extensible Markup Language (XML)", "Debian: the universal operating system"}, _
                     Headings(range))
        ' A page with no summary gets no description line.
        Dim nginx As XElement = Named(range, "Heading").ElementAt(1)
        Assert.Equal({"nginx is an HTTP and reverse proxy server that hands requests to FastCGI applications."}, Named(nginx, "P").Select(Function(p) p.Value))
        Assert.Equal("http://nginx.org/", Named(nginx, "Hyperlink").Single().@url)
        ' Skip(5) passes over the one link per heading; the two links that remain repeat the query
        ' text on the web and groups searches.
        Assert.Equal({"http://www.google.com/search?q=WEB", "http://groups.google.com/groups?q=WEB"}, _
                     Named(range, "Hyperlink").Skip(5).Select(Function(link) link.@url))
        Assert.StartsWith("Search took ", Named(range, "P").Last().Value)
        Assert.Equal(App & "gLogo.gif", Named(range, "Image").First().@source)
    End Sub

    <Fact>
    Public Sub StartAtPlainTextAndNoMatchAreSearchedToo()
        ' StartAt goes in the query namespace, and QueryPacket places it inside Query.
        Dim startAt As XElement = <Range xmlns="urn:Microsoft.Search.Query"><StartAt>4</StartAt></Range>
        Dim range As XElement = Query(QueryPacket("web", "Microsoft Word", startAt))
        ' The first child of Range echoes the start, and starting at 4 of 5 matches leaves the
        ' last two.
        Assert.Equal("4", range.Elements().First().Value)
        Assert.Equal({"Extensible Markup Language (XML)", "Debian: the universal operating system"}, Headings(range))

        ' A bare string, not a query packet, is still searched.
        Assert.Equal({"SQLite home page", "Debian: the universal operating system"}, Headings(Query("sqlite")))

        ' Every word must appear, so "web", "of" and "nothing" together match no page, and
        ' TotalAvailable is 0.
        range = Query(QueryPacket("web of nothing", "Microsoft Word"))
        Assert.Empty(Headings(range))
        Assert.Equal("0", Named(range, "TotalAvailable").Single().Value)
    End Sub

    <Fact>
    Public Sub EmptyQueryGivesAnEmptyAnswerAndStatusSucceeds()
        ' An empty queryXml gets an empty answer rather than a fault.
        Assert.Equal("", CallService("GoogleResearchLibraryVBNet/Query.asmx", "Query", "queryXml", ""))
        Assert.Equal("SUCCESS", CallService("GoogleResearchLibraryVBNet/Query.asmx", "Status"))
    End Sub

End Class

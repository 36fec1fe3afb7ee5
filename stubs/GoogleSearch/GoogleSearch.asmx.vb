' Stand-in for the web-search SOAP service that 003's GoogleSearchService client
' (com/google/api/Reference.vb) calls at a fixed address that can't be had here; 003's proxy
' setting sends the call to this one. It answers doGoogleSearch, the only call made, in the
' RPC/encoded form the client reads, searching the pages in Pages.xml: every word of q must
' appear in a page's title or snippet, and start (from 1) and maxResults page through the matches.

<WebService(Namespace:="urn:GoogleSearch"), SoapInclude(GetType(ResultElement))> _
Public Class GoogleSearchService
    Inherits WebService

    <WebMethod(), SoapRpcMethod("urn:GoogleSearchAction", RequestNamespace:="urn:GoogleSearch", ResponseNamespace:="urn:GoogleSearch")> _
    Public Function doGoogleSearch(ByVal key As String, ByVal q As String, ByVal start As Integer, ByVal maxResults As Integer, ByVal filter As Boolean, ByVal restrict As String, ByVal safeSearch As Boolean, ByVal lr As String, ByVal ie As String, ByVal oe As String) As <SoapElement("return")> GoogleSearchResult
        Dim timer As Stopwatch = Stopwatch.StartNew()
        Dim words() As String = q.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim pages As New XmlDocument
        pages.Load(Server.MapPath("Pages.xml"))

        Dim matches As New List(Of ResultElement)
        For Each page As XmlElement In pages.DocumentElement.SelectNodes("Page")
            Dim found As New ResultElement With {.title = page("Title").InnerText, .snippet = page("Snippet").InnerText, _
                .summary = page("Summary").InnerText, .URL = page("URL").InnerText, _
                .hostName = New Uri(page("URL").InnerText).Host, .cachedSize = "", .directoryTitle = ""}
            Dim text As String = found.title & " " & found.snippet
            If words.Length > 0 AndAlso words.All(Function(word) text.IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0) Then
                matches.Add(found)
            End If
        Next

        Dim result As New GoogleSearchResult
        result.resultElements = matches.Skip(start - 1).Take(maxResults).ToArray()
        result.searchQuery = q
        result.searchComments = ""
        result.searchTips = ""
        result.estimatedTotalResultsCount = matches.Count
        result.estimateIsExact = True
        result.startIndex = start
        result.endIndex = start + result.resultElements.Length - 1
        result.directoryCategories = New DirectoryCategory() {}
        result.searchTime = timer.Elapsed.TotalSeconds
        Return result
    End Function

End Class

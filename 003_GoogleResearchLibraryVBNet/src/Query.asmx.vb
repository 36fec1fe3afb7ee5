' Answers search queries sent as XML. Query pulls the search text and an optional start index out
' of the request, loads a response template from the application folder, and fills the template's
' Range element with markup built by QueryGoogle. QueryGoogle calls the remote search through the
' GoogleSearchService proxy. It then streams a header, one heading per hit, follow-up links, the
' timing and a footer image through an XmlTextWriter, with StripHtml cleaning the hit text. The
' three fields read configuration and request paths when each instance is built, and both methods
' share them.
Option Strict On
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Xml
Imports System.IO
Imports System.Text
Imports GoogleResearchLibraryVBNet.com.google.api

''' <summary>
''' Uses the same SOAP namespace as the registration service, so both services answer under one
''' namespace.
''' </summary>
<WebService(Namespace:="urn:Microsoft.Search")> Public Class QueryProcessor
    Inherits System.Web.Services.WebService


#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'CODEGEN: This call is required by the Web Services Designer
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    'CODEGEN: This procedure is required by the Web Services Designer
    'Do not modify it using the code editor.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This method is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' The base class is disposed whether or not disposing is set, so its own cleanup always
        ' runs.
        MyBase.Dispose(disposing)
    End Sub

#End Region
    ''' <summary>
    ''' Page size passed to the search call and echoed back as Count. Convert.ToInt32 turns a
    ''' missing setting (Nothing) into 0, and it throws on non-numeric text when the instance is
    ''' built.
    ''' </summary>
    Private ResultsPerPage As Integer = Convert.ToInt32(System.Configuration.ConfigurationSettings.AppSettings("ResultsPerPage"))
    ''' <summary>
    ''' Folder of the service on disk, used to find the response template. Reading
    ''' HttpContext.Current here needs an active request, which exists because ASP.NET builds the
    ''' service object for each call.
    ''' </summary>
    Private physicalPath As String = HttpContext.Current.Server.MapPath(".")
    ''' <summary>
    ''' Public base URL for the response images. With ServerPath set to S and the application at
    ''' /lib, this yields S/lib/, and image file names are appended to it.
    ''' </summary>
    Private httpPath As String = System.Configuration.ConfigurationSettings.AppSettings("ServerPath") & HttpContext.Current.Request.ApplicationPath & "/"

    ''' <summary>
    ''' cacheDuration keeps each reply for an hour for each distinct queryXml, so a repeated
    ''' identical request skips the remote search.
    ''' </summary>
    <WebMethod(cacheDuration:=3600)> Public Function Query(ByVal queryXml As String) As String
        ' Empty input gets an empty reply before any parsing.
        If queryXml.Length = 0 Then
            Return ""
        End If

        Dim Keyword As String, OfficeName As String, namespaceManager As XmlNamespaceManager
        ' Index used when the request names none; 1 is the first hit.
        Dim startAt As Integer = 1

        'Retrieve the keyword from the research pane
        Dim queryDocument As XmlDocument = New XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities referenced by the
        ' request.
        queryDocument.XmlResolver = Nothing
        Try
            queryDocument.LoadXml(queryXml)
            Dim qNamespaceManager As XmlNamespaceManager = New XmlNamespaceManager(queryDocument.NameTable)
            qNamespaceManager.AddNamespace("ns", "urn:Microsoft.Search.Query")
            qNamespaceManager.AddNamespace("oc", "urn:Microsoft.Search.Query.Office.Context")
            ' SelectSingleNode returns Nothing when an element is absent, so reading InnerText
            ' then throws and control passes to the Catch blocks below.
            Keyword = queryDocument.SelectSingleNode("//ns:QueryText", qNamespaceManager).InnerText
            OfficeName = queryDocument.SelectSingleNode("//oc:Name", qNamespaceManager).InnerText
            'Retrieve current response start index
            Try
                'If pages were jumped
                startAt = Convert.ToInt32(queryDocument.SelectSingleNode("//ns:StartAt", qNamespaceManager).InnerText)
            Catch
                ' A missing or non-numeric StartAt means the first page.
                startAt = 1
            End Try
        Catch ex As Exception
            ' If the text is not well-formed XML or the QueryText lookup fails, the whole raw
            ' input becomes the search text and startAt stays 1.
            Keyword = queryXml
        End Try
        'Retrieve the response xml wrapper
        Dim EmptyResponse As XmlDocument = New XmlDocument
        Try
            ' The wrapper template must sit beside the service; without it the reply is empty.
            EmptyResponse.Load(physicalPath & "\\ResponseWrapper.xml")
        Catch ex As Exception
            Return ""
        End Try

        'Insert search results into xml response
        namespaceManager = New XmlNamespaceManager(EmptyResponse.NameTable)
        namespaceManager.AddNamespace("ns", "urn:Microsoft.Search.Response")
        ' Range receives the generated markup, and the rest of the template is returned unchanged.
        ' Assigning InnerXml parses the fragment from QueryGoogle, so the empty string from a
        ' failed search leaves Range empty.
        Dim range As XmlNode = EmptyResponse.SelectSingleNode("//ns:Range", namespaceManager)

        'Get Google results
        range.InnerXml = QueryGoogle(Keyword, startAt)
        'Return xml string
        Return (EmptyResponse.InnerXml)

    End Function

    ''' <summary>
    ''' Builds the content of Range as a fragment of several sibling elements rather than one rooted
    ''' document, which InnerXml accepts. Any failure in the remote call or while writing returns an
    ''' empty string.
    ''' </summary>
    Private Function QueryGoogle(ByVal queryString As String, ByVal startAt As Integer) As String

        Dim writer As StringWriter = New StringWriter()
        Dim xmlTxtWtr As XmlTextWriter = New XmlTextWriter(writer)

        Dim searchService As New GoogleSearchService
        Try
            ' Arguments follow the proxy's positional order: the key from configuration, the text,
            ' the start index, the page size, filter on, no restrict value, safe search on, and
            ' empty language and encoding values.
            Dim searchResults As GoogleSearchResult = searchService.doGoogleSearch( _
                                        System.Configuration.ConfigurationSettings.AppSettings("GoogleKey"), _
                                        queryString, startAt, ResultsPerPage, True, "", True, "", "", "")

            'Openning response <Results>
            With xmlTxtWtr
                .WriteElementString("StartAt", startAt.ToString())
                ' Count is the configured page size, not the number of hits actually returned.
                .WriteElementString("Count", ResultsPerPage.ToString())
                .WriteElementString("TotalAvailable", searchResults.estimatedTotalResultsCount.ToString())
                .WriteStartElement("Results")

                'Openning <content> namespace
                .WriteStartElement("Content", "urn:Microsoft.Search.Response.Content")

                'Logo
                .WriteStartElement("Image")
                ' Image sources are absolute URLs built from httpPath, so the client fetches them
                ' from this server.
                .WriteAttributeString("source", httpPath & "gLogo.gif")
                .WriteEndElement()

                For Each result As ResultElement In searchResults.resultElements

                    'Write title and  link
                    .WriteStartElement("Heading")
                    .WriteAttributeString("collapsible", "true")
                    ' A hit with an empty title still gets heading text, so it still appears.
                    If (result.title.Length > 0) Then
                        .WriteElementString("Text", StripHtml(result.title).Trim())
                    Else
                        .WriteElementString("Text", "No Title")
                    End If

                    ' The summary is written only under a non-empty snippet; a hit with no snippet
                    ' shows just its title and link.
                    If (result.snippet.Length > 0) Then
                        .WriteElementString("P", StripHtml(result.snippet))
                        If (result.summary.Length > 0) Then
                            .WriteStartElement("P")
                            .WriteStartElement("Char")
                            ' Only the "Description: " label sits inside the light Char element.
                            ' The summary follows as plain text in the same P.
                            .WriteAttributeString("light", "true")
                            .WriteString("Description: ")
                            .WriteEndElement()
                            .WriteString(StripHtml(result.summary))
                            .WriteEndElement()
                        End If
                    End If

                    .WriteStartElement("Hyperlink")
                    .WriteAttributeString("url", result.URL)
                    .WriteElementString("Text", result.URL)
                    .WriteEndElement()

                    ' Closes Heading, so each hit's paragraphs and link nest under its heading.
                    .WriteEndElement()

                Next

                'Hyper link to Google
                .WriteElementString("HorizontalRule", "")
                .WriteStartElement("Hyperlink")
                ' UrlEncode turns spaces into + and escapes reserved characters; for example, "a
                ' b&c" becomes "a+b%26c".
                .WriteAttributeString("url", "http://www.google.com/search?q=" & HttpUtility.UrlEncode(queryString))
                .WriteElementString("Text", "Continue your search at Google.com ...")
                .WriteEndElement()
                .WriteStartElement("Hyperlink")
                .WriteAttributeString("url", "http://groups.google.com/groups?q=" & HttpUtility.UrlEncode(queryString))
                .WriteElementString("Text", "Search at groups.Google.com ...")
                .WriteEndElement()
                'Write elapsed time

                .WriteElementString("P", "Search took " & Math.Round(searchResults.searchTime, 2).ToString() & " seconds.")

                .WriteElementString("HorizontalRule", "")

                'Write footer
                .WriteStartElement("Image")
                .WriteAttributeString("source", httpPath & "oz15owide.gif")
                .WriteEndElement()

                ' Closes Content and then Results, the two elements still open. Close flushes the
                ' writer before the StringWriter text is read.
                .WriteEndElement()
                .WriteEndElement()
                .Close()

            End With
        Catch ex As Exception
            Return ""
        End Try

        Return (writer.ToString())
    End Function

    ''' <summary>
    ''' Removes bold and break tags, quote entities and spaced ellipses, and decodes &amp;amp;; for
    ''' example, "&lt;b&gt;Cats&lt;/b&gt; &amp;amp; dogs" becomes "Cats &amp; dogs". The writer
    ''' escapes &amp; again when the text is written, so the output stays well-formed.
    ''' </summary>
    Private Function StripHtml(ByVal html As String) As String
        Dim stripped As StringBuilder = New StringBuilder(html)
        stripped.Replace("<b>", "")
        stripped.Replace("</b>", "")
        stripped.Replace("<br>", "")
        stripped.Replace("&quot;", "")
        stripped.Replace(" ... ", "")
        ' &amp; is decoded last, so "&amp;quot;" ends up as "&quot;" instead of being removed.
        stripped.Replace("&amp;", "&")
        Return stripped.ToString()
    End Function

    ''' <summary>
    ''' Returns a fixed reply, so a caller can check that the service answers without running a
    ''' search.
    ''' </summary>
    <WebMethod()> Public Function Status() As String
        Return ("SUCCESS")
    End Function

End Class

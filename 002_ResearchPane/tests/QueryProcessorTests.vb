''' <summary>
''' Calls the served QueryProcessor.asmx over SOAP against the sample data of
''' App_Data/ResearchPane.sql.
''' </summary>
Public Class QueryProcessorTests
    ''' <summary>
    ''' Relative to the host and port that CallService puts in front, so the service has to be
    ''' served under the ResearchPane application.
    ''' </summary>
    Private Const Service As String = "ResearchPane/QueryProcessor.asmx"
    ''' <summary>
    ''' This query text opens the advanced search form, and it is also the last or first NewQuery
    ''' link in several answers, so tests compare against this constant.
    ''' </summary>
    Private Const AdvancedSearch As String = "Advanced Product Search"

    ''' <summary>
    ''' The Results of a query; parameters are pairs of a service parameter's name and its value.
    ''' </summary>
    Private Shared Function Query(ByVal queryText As String, ByVal applicationName As String, ByVal ParamArray parameters() As String) As XElement
        ' Each name and value pair becomes an element in this namespace inside ServiceParameters,
        ' which QueryPacket places inside Query next to Context; ("ProductCategoryRequery",
        ' "Disguises") gives a ProductCategoryRequery element holding Disguises.
        Dim serviceParameters As XNamespace = "urn:Microsoft.Search.Office.ServiceParameters"
        Dim given As New XElement(serviceParameters + "ServiceParameters")
        ' Steps by two over name and value pairs, so parameters must come in pairs; with an odd
        ' count, parameters(i + 1) is out of range on the last step.
        For i As Integer = 0 To parameters.Length - 1 Step 2
            given.Add(New XElement(serviceParameters + parameters(i), parameters(i + 1)))
        Next
        ' The service answers its Results XML as one string inside QueryResult, so that string is
        ' parsed again here.
        Dim answer As String = CallService(Service, "Query", "queryXml", QueryPacket(queryText, applicationName, given))
        ' Single throws unless exactly one Results element comes back, which fails the calling
        ' test.
        Return Named(XElement.Parse(answer), "Results").Single()
    End Function

    ''' <summary>
    ''' Value joins the text of all descendants with nothing between, so a Record reads as "Unit
    ''' Cost$129.99".
    ''' </summary>
    Private Shared Function Texts(ByVal elements As IEnumerable(Of XElement)) As String()
        Return elements.Select(Function(element) element.Value).ToArray()
    End Function

    ''' <summary>
    ''' The query attribute of each NewQuery element, in document order, is the follow-up search
    ''' that the answer links to.
    ''' </summary>
    Private Shared Function NewQueries(ByVal results As XElement) As String()
        Return Named(results, "NewQuery").Select(Function(element) element.@query).ToArray()
    End Function

    ''' <summary>
    ''' How many files that this machine's processes hold open are the data store.
    ''' </summary>
    Private Shared Function OpenDataStoreFiles() As Integer
        ' Counts across every folder under /proc, where each entry of a process's fd folder is a
        ' symbolic link to a file that process holds open.
        Dim count As Integer = 0
        For Each process As String In IO.Directory.GetDirectories("/proc")
            Try
                ' Folders with no fd, vanished processes and other users' processes throw and are
                ' skipped; String.Concat turns a Nothing LinkTarget into an empty string, so
                ' EndsWith never sees Nothing.
                count += New IO.DirectoryInfo(process & "/fd").GetFileSystemInfos().Count(Function(file) String.Concat(file.LinkTarget).EndsWith("ResearchPane.db"))
            Catch
                ' Not a process, gone, or not this user's.
            End Try
        Next
        Return count
    End Function

    <Fact>
    Public Sub ModelNumberGivesTheProductDetails()
        ' The lower-case model number still yields CM100's details.
        Dim results As XElement = Query("cm100", "Microsoft Word")

        ' The name comes first, then the model number in parentheses with a leading space.
        Assert.Equal({"Pocket Radio", " (CM100)"}, Texts(Named(results, "Char")))
        Assert.Equal("http://127.0.0.1:8080/ResearchPane/images/CM100.gif", Named(results, "Image").Single().@source)
        Assert.Equal({"Unit Cost$129.99", "Units In Stock12", "Product CategoryCommunicationsView Category Details", "Model NumberCM100"}, _
                     Texts(Named(results, "Record")))
        ' Here the category comes first, then its products, and the advanced search link comes
        ' last.
        Assert.Equal({"Communications", "CM100", "CM200", AdvancedSearch}, NewQueries(results))
        Dim inserted As XElement = Named(results, "ProductName").Single()
        ' The inserted element carries product ID 1 and category ID 1 as attributes, with the
        ' model number as its text.
        Assert.Equal("1 1 CM100", inserted.@ProductID & " " & inserted.@CategoryID & " " & inserted.Value)

        ' Only the listed applications get the insertable line.
        Assert.Empty(Named(Query("CM100", "Microsoft PowerPoint"), "Line"))
    End Sub

    <Fact>
    Public Sub CategoryNameGivesItsProductsAndTheDropDownSwitchesCategory()
        ' A term in mixed case still selects the Surveillance category in the drop-down.
        Dim results As XElement = Query("sURVEILLANCE", "Microsoft Word")
        Assert.Equal("Surveillance", Named(results, "Option").Single(Function(element) element.@selected = "true").@id)
        ' In this answer the advanced search link comes before the category's products, unlike in
        ' the product-details answer.
        Assert.Equal({AdvancedSearch, "SV300", "SV200", "SV100"}, NewQueries(results))
        Assert.Contains("$399.00", Texts(Named(results, "Char")))

        ' With the query text None, the ProductCategoryRequery parameter chooses the category, as
        ' changing the drop-down does.
        results = Query("None", "Microsoft Word", "ProductCategoryRequery", "Disguises")
        Assert.Equal("Disguises", Named(results, "Option").Single(Function(element) element.@selected = "true").@id)
        Assert.Equal({AdvancedSearch, "DG200", "DG100"}, NewQueries(results))
    End Sub

    <Fact>
    Public Sub WordFromDescriptionsGivesHighlightedKeywordResults()
        Dim results As XElement = Query("THAT", "Microsoft Word")
        ' Five product descriptions hold the word, and each gets one underlined Char carrying the
        ' term as typed.
        Assert.Equal({"SV300", "SV200", "SV100", "CM100", "DG200"}, NewQueries(results))
        Assert.Equal(5, Named(results, "Char").Where(Function(element) element.@underline = "true" And element.Value = "THAT").Count())
        Assert.Equal("Your search returned 5 products.", Named(results, "P").Last().Value)
    End Sub

    <Fact>
    Public Sub UnknownTermListsCategoriesAndTheirTopProducts()
        Dim results As XElement = Query("nothing-like-it", "Microsoft Word")
        Assert.Equal("The search term nothing-like-it returned no results. The following is a sample list of searchable terms:", _
                     Named(results, "P").First().Value)
        ' Categories come first, sorted by name, then two products per category, matching the
        ' LIMIT 2 of GetData_ProductsTopList; SV300 is therefore left out.
        Assert.Equal({"Communications", "Disguises", "Surveillance", "CM100", "CM200", "DG100", "DG200", "SV100", "SV200", AdvancedSearch}, _
                     NewQueries(results))
        ' Each reader it opened is closed, and its connection with it.
        Assert.Equal(0, OpenDataStoreFiles())
    End Sub

    <Fact>
    Public Sub AdvancedSearchFiltersByCategoryPriceAndStock()
        Dim results As XElement = Query(AdvancedSearch, "Microsoft Word")
        Assert.Equal({"All", "Communications", "Disguises", "Surveillance"}, Named(results, "Option").Select(Function(element) element.@id))
        ' With no service parameters, the form lists every category and an empty Content.
        Assert.Empty(Named(results, "Content").Single().Elements())

        ' The checkbox is sent with an empty value and still counts as checked.
        results = Query(AdvancedSearch, "Microsoft Word", "AdvancedSearchRadioGroup", "All", "AdvancedSearchEditLow", "100", _
                        "AdvancedSearchEditHigh", "400", "AdvancedSearchCheckbox", "")
        Assert.Equal({"SV300", "CM100", "DG200", "CM200"}, NewQueries(results))
        Assert.Equal("Your search returned 4 products.", Named(results, "P").Last().Value)

        ' A price that is not a number sets no bound and gets the form's label.
        results = Query(AdvancedSearch, "Microsoft Word", "AdvancedSearchRadioGroup", "Surveillance", "AdvancedSearchEditLow", "cheap")
        ' "cheap" fails IsNumeric, so no low bound is set and all three Surveillance products
        ' return.
        Assert.Equal({"Please provide a valid number for the Low Price."}, Texts(Named(results, "Label")))
        Assert.Equal({"SV300", "SV200", "SV100"}, NewQueries(results))

        ' The category test shows a $399.00 Surveillance product, so the empty result at 390 means
        ' the checkbox left that product out as not in stock.
        results = Query(AdvancedSearch, "Microsoft Word", "AdvancedSearchRadioGroup", "Surveillance", "AdvancedSearchEditLow", "390", _
                        "AdvancedSearchCheckbox", "")
        Assert.Empty(NewQueries(results))
        Assert.StartsWith("NOTE:  your request returned 0 results.", Named(results, "P").First().Value)
    End Sub

    <Fact>
    Public Sub EmptyQueryGivesAnEmptyAnswerAndStatusSucceeds()
        ' An empty queryXml returns an empty string rather than a fault; Status takes no argument,
        ' so CallService sends an empty method element.
        Assert.Equal("", CallService(Service, "Query", "queryXml", ""))
        Assert.Equal("SUCCESS", CallService(Service, "Status"))
    End Sub

End Class

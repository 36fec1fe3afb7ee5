Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Web.HttpUtility
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Clients address the web methods under this XML namespace. Changing it changes the SOAP action
''' and the element namespace they must send.
''' </summary>
<WebService( _ 
    Namespace:="urn:Microsoft.Search")>  _
Public Class QueryProcessor
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' ASP.NET creates a new service instance for each call, so this helper is not shared between
    ''' requests.
    ''' </summary>
    Private Utils As New clsUtils()

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This method is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "WebService Entry Points"
    ''' <summary>
    ''' Entry point. Parses the request XML, picks one kind of response and returns the template
    ''' with those results inserted. An exception from parsing, loading the template or the data
    ''' calls ends the call as a SOAP fault, except in the advanced search product query, which has
    ''' its own handler.
    ''' </summary>
    <WebMethod()> _
    Public Function Query(ByVal queryXml As String) As String
        Dim strApplicationName As String
        Dim xmlRequestPackage As New XmlDocument()
        Dim xmlResponseTemplate As New XmlDocument()
        Dim strResults As New StringBuilder
        Dim strQueryText As String

        'Check to see if the queryXml is empty, this would indicate that the
        ' MSN search service is testing us (because our status returned good
        ' from the .asmx?op=Status service.
        If queryXml = "" Then
            ' This return comes before any parsing, so an empty request gets an empty string
            ' rather than the wrapped response.
            Return ""
        End If

        'Load the query packate into an XMLDocument, so we can extract the 
        ' parameters and query text.
        xmlRequestPackage.LoadXml(queryXml)

        'Create an namespace manager and load the various Namespace elements
        ' required for the package manipulation and reconstruction.
        Dim nsQuery As New XmlNamespaceManager(xmlRequestPackage.NameTable)
        With nsQuery
            ' These prefixes belong to this manager and need not match the prefixes used in the
            ' request; only the namespace URIs must match. The request must contain QueryText and
            ' oc:Name elements, or reading InnerText below throws and the call fails.
            .AddNamespace("ns", "urn:Microsoft.Search.Query")
            .AddNamespace("sp", "urn:Microsoft.Search.Office.ServiceParameters")
            .AddNamespace("oc", "urn:Microsoft.Search.Query.Office.Context")
        End With

        'Get the text needed to query the DB (SearchText, Category selection, etc.)                         
        strQueryText = xmlRequestPackage.SelectSingleNode("//ns:QueryText", nsQuery).InnerText
        ' App name.  As above.  Also needed for other functions.
        strApplicationName = xmlRequestPackage.SelectSingleNode("//oc:Name", nsQuery).InnerText

        'Check to see if this query is the result of a Category RequerY
        If Not xmlRequestPackage.SelectSingleNode("//sp:ProductCategoryRequery", nsQuery) Is Nothing Then
            ' Use the selection of the drop-down list instead of the text of
            ' the Query ("None")
            strQueryText = xmlRequestPackage.SelectSingleNode("//sp:ProductCategoryRequery", nsQuery).InnerText
        End If

        'Load the responsepacketwrapper.xml file
        xmlResponseTemplate.Load(Utils.GetCurrentPath & "\xml\ResponsePacketWrapper.xml")

        'Create an namespace manager and load the main namespace.
        Dim nsResponseWrapper As New XmlNamespaceManager(xmlResponseTemplate.NameTable)
        ' The response template must contain a Results element in this namespace. The results are
        ' assigned into it as inner XML, so every Response_ fragment must be well-formed.
        nsResponseWrapper.AddNamespace("ns", "urn:Microsoft.Search.Response")


        'Determine which type of response/query this is, depending on the
        'results of the XML prior to insertion into the Response Packet wrapper
        If strQueryText = "Advanced Product Search" Then
            Dim strRequestedCategory As String, strRequestedLowPrice As String
            Dim strRequestedHighPrice As String, blnRequestedInStock As Boolean

            'This is the "advanced search form".  Here we need to collect the data from
            'the XmlDocument for the various elements from the source query.
            If Not xmlRequestPackage.SelectSingleNode("//sp:AdvancedSearchRadioGroup", nsQuery) Is Nothing Then
                ' The element names read here are the ids given to the form controls in
                ' Response_AdvancedSearchForm. A control absent from the request counts as empty.
                strRequestedCategory = xmlRequestPackage.SelectSingleNode("//sp:AdvancedSearchRadioGroup", nsQuery).InnerText
            Else
                strRequestedCategory = ""
            End If

            If Not xmlRequestPackage.SelectSingleNode("//sp:AdvancedSearchEditLow", nsQuery) Is Nothing Then
                strRequestedLowPrice = xmlRequestPackage.SelectSingleNode("//sp:AdvancedSearchEditLow", nsQuery).InnerText
            Else
                strRequestedLowPrice = ""
            End If

            If Not xmlRequestPackage.SelectSingleNode("//sp:AdvancedSearchEditHigh", nsQuery) Is Nothing Then
                strRequestedHighPrice = xmlRequestPackage.SelectSingleNode("//sp:AdvancedSearchEditHigh", nsQuery).InnerText
            Else
                strRequestedHighPrice = ""
            End If

            ' Only the presence of the checkbox element is tested; its text is ignored.
            If Not xmlRequestPackage.SelectSingleNode("//sp:AdvancedSearchCheckbox", nsQuery) Is Nothing Then
                blnRequestedInStock = True
            Else
                blnRequestedInStock = False
            End If
            'Call the Response_AdvancedSearchForm function, supply the above variables
            'as parameters to the function, receive back the resulting XML.
            strResults.Append(Response_AdvancedSearchForm(strRequestedCategory, strRequestedLowPrice, strRequestedHighPrice, blnRequestedInStock))
        Else
            'This is not an advanced search, so let's try to match off of the Query
            ' text to see what we're going to do here....

            ' Call the various functions with the returned ADO recordset as a parameter
            ' and echo back the appropriate XML to the output stream.

            Dim tmpResult As String

            'So we send our Product specific search once again:
            'Now check for specific product details.  A search on specific
            'products should return a specific piece-o-data on that product.
            tmpResult = Response_ProductDetails(strQueryText, strApplicationName)

            ' Each search function returns an empty string when its reader gives no rows. That
            ' empty string is the only signal for the fall-through order: product details, then
            ' category, then keyword, then the no-results page.
            If tmpResult <> "" Then
                'We have product data ... return it.
                strResults.Append(tmpResult)
            Else
                ' Searching by individual Product failed, try searching by 
                ' it's parent product category/department:  Call the
                'Response_ProductSummaryForCategory which returns the Product summaries
                'for that Product Category.
                tmpResult = Response_ProductSummaryForCategory(strQueryText)


                ' The category dropdown form goes before the summaries so the user can switch
                ' category in the same response.
                If tmpResult <> "" Then
                    'The search string was a product department
                    strResults.Append(Response_CategoryListAsForm(strQueryText))
                    strResults.Append(tmpResult)
                Else
                    ' Searching for a Product department failed, try searching
                    ' for specific Products that have been requested.
                    tmpResult = Response_ProductKeywordSearch(strQueryText)

                    If tmpResult <> "" Then
                        'We have keyword data
                        strResults.Append(tmpResult)
                    Else
                        'There were no results from the query
                        strResults.Append(Response_NoResults(strQueryText))
                    End If

                End If

            End If

        End If


        'Assign the results to the "ns:results" element of the 
        'ResponsePacketWrapper.xml file.
        xmlResponseTemplate.SelectSingleNode("//ns:Results", nsResponseWrapper).InnerXml = strResults.ToString

        'Return the results back to the calling application.
        Return xmlResponseTemplate.InnerXml

    End Function

#End Region


    ' Users are displayed with an ADVANCED SEARCH form for category 
    ' requested.
    Private Function Response_AdvancedSearchForm(ByVal category As String, _
                                                 ByVal lowPrice As String, _
                                                 ByVal highPrice As String, _
                                                 ByVal inStock As Boolean) As String

        ' Always writes a Form followed by a Content block. Products are queried only when a
        ' category was chosen, so the first display of the form shows neither results nor the
        ' zero-results note.
        Dim rdrCategoryList As OleDbDataReader
        Dim StreamFlipper As New MemoryStream
        Dim SR As StreamReader
        Dim XTW As XmlTextWriter
        Dim rdrAdvancedSearch As OleDbDataReader
        Dim Exp As Exception
        Dim intRecordCount As Integer
        ' Passing Nothing as the encoding makes the writer emit UTF-8, which the default
        ' StreamReader reads back. No WriteStartDocument is called, so the output is a fragment
        ' with no declaration, fit to be placed inside the Results element.
        XTW = New XmlTextWriter(StreamFlipper, Nothing)
        With XTW

            ' ============================================================
            ' This is a 3-part advanced terms search form.  Basically, the
            ' user can specify three options to limit the search terms.
            ' Category, Price range and whether or not to includ goods
            ' that are temporarily out of stock.
            ' ============================================================

            .WriteStartElement("Form", "urn:Microsoft.Search.Response.Form")

            ' ==========================================
            ' The category radio group
            ' ==========================================
            .WriteStartElement("RadioGroup")
            .WriteAttributeString("id", "AdvancedSearchRadioGroup")
            .WriteElementString("Text", "Select a Category for this search:")

            ' Add an option for each category respectively
            .WriteStartElement("Option")
            .WriteAttributeString("id", "All")
            .WriteAttributeString("selected", "true")
            .WriteElementString("Text", "All Categories")
            .WriteEndElement()

            rdrCategoryList = Utils.GetData_CategoryList

            Do While rdrCategoryList.Read
                .WriteStartElement("Option")
                .WriteAttributeString("id", CStr(rdrCategoryList("CategoryName")))
                ' Marks the previously chosen category so the radio group keeps that choice across
                ' requeries.
                If rdrCategoryList("CategoryName") = category Then .WriteAttributeString("selected", "true")
                .WriteElementString("Text", CStr(rdrCategoryList("CategoryName")))
                .WriteEndElement()
            Loop

            ' Close the RadioGroup object
            .WriteEndElement()

            If Not rdrCategoryList Is Nothing Then
                rdrCategoryList.Close()
            End If
            ' ============================================
            ' The low price edit
            ' ============================================

            .WriteStartElement("Edit")
            .WriteAttributeString("id", "AdvancedSearchEditLow")
            ' The entered value is echoed back so it survives the requery.
            If Not lowPrice = "" Then
                .WriteAttributeString("value", lowPrice)
            End If
            .WriteElementString("Text", "Product low price (Optional):")

            .WriteEndElement()
            ' Add the Label element to the form if the value is not numeric
            If Not lowPrice = "" And Not IsNumeric(lowPrice) Then
                .WriteElementString("Label", "Please provide a valid number for the Low Price.")
            End If

            ' ============================================
            ' The high price Edit
            ' ============================================
            .WriteStartElement("Edit")
            .WriteAttributeString("id", "AdvancedSearchEditHigh")
            If Not highPrice = "" Then
                .WriteAttributeString("value", highPrice)
            End If
            .WriteElementString("Text", "Product high price (Optional):")
            .WriteEndElement()
            ' Add the Label element to the form if the value is not numeric
            If Not highPrice = "" And Not IsNumeric(highPrice) Then
                .WriteElementString("Label", "Please provide a valid number for the High Price.")
            End If

            ' ============================================
            ' The CheckBox property 
            ' ============================================
            .WriteStartElement("Checkbox")
            ' The checkbox is written selected only when the request carried it, matching the
            ' presence test in Query.
            .WriteAttributeString("id", "AdvancedSearchCheckbox")
            If inStock = True Then
                .WriteAttributeString("selected", "true")
            End If
            .WriteElementString("Text", "Only show items in stock")
            .WriteEndElement()

            ' ============================================
            ' Search Button
            ' ============================================
            .WriteStartElement("Button")
            ' The control ids in this form must stay equal to the element names Query looks for
            ' after a requery.
            .WriteAttributeString("id", "AdvancedSearchButton")
            .WriteAttributeString("icon", "go")
            .WriteAttributeString("action", "requery")

            .WriteEndElement()

            ' Close the Form object
            .WriteEndElement()

            ' ============================================================
            ' Start the Content object to output the results
            ' ============================================================
            .WriteStartElement("Content", "urn:Microsoft.Search.Response.Content")

            ' Any exception from the product query or from reading rows gets the same zero-results
            ' note; the exception itself is not reported.
            Try

                ' Products are selected here based on data submitted in the parameters.  It does
                ' not matter what the search criteria is, the products are selected based on the above
                ' form parameters.  See GetData_DataProductsAdvancedSearch for more details.
                ' Note that zero records raises an error of NO CURRENT RECORD, oddly enough.  In the
                ' case of this sample file, there are no products "out of stock".  As a result, the
                ' error is triggered (since the lack of products constitutes as a search error).
                ' The only way to resolve this is with an error handler.  This will spit out a
                ' unique piece of text to the screen in the case of zero results.  Any other error
                ' also spits out the same response.

                intRecordCount = 0

                ' Determine if a category was selected or not
                If Not category = "" Then
                    rdrAdvancedSearch = Utils.GetData_DataProductsAdvancedSearch(category, lowPrice, highPrice, inStock)

                    ' This rule is written only when a category was chosen; the Catch writes its
                    ' own rule.
                    .WriteElementString("HorizontalRule", "")

                    Do While rdrAdvancedSearch.Read

                        intRecordCount = intRecordCount + 1
                        ' The lead-in sentence is written only before the first row, so zero rows
                        ' leave nothing above the Catch output.
                        If intRecordCount = 1 Then
                            .WriteElementString("P", "Your search returned the following results:")
                        End If

                        .WriteStartElement("P")

                        .WriteStartElement("Char")
                        .WriteAttributeString("bold", "true")
                        .WriteString(CStr(rdrAdvancedSearch("ModelName") & ":"))
                        .WriteEndElement()
                        ' Each description is cut to its first 80 characters and "...." is always
                        ' appended. A 30-character description appears whole, followed by "....".
                        .WriteString(" " & Left(CStr(rdrAdvancedSearch("Description")), 80) & "....")

                        .WriteEndElement()

                        ' Create a new query for the user based on the current product listed
                        ' so that they can easily view more detail.
                        .WriteStartElement("NewQuery")
                        .WriteAttributeString("query", CStr(rdrAdvancedSearch("ModelNumber")))
                        .WriteElementString("Text", "Product Details ...")
                        .WriteEndElement()

                    Loop

                    If intRecordCount = 0 Then
                        ' With zero rows, control must leave the Try here so the Catch below
                        ' writes the zero-results note instead of the count line.
                        Throw Exp
                    End If

                    ' For example, three rows give "Your search returned 3 products."
                    .WriteElementString("P", "Your search returned " & intRecordCount & " products.")
                End If

            Catch exc As Exception

                .WriteElementString("HorizontalRule", "")

                .WriteStartElement("P")
                .WriteStartElement("Char")
                .WriteAttributeString("bold", "true")
                .WriteAttributeString("italics", "true")
                .WriteString("NOTE:  ")
                .WriteEndElement()
                .WriteString("your request returned 0 results. Please modify the requested search parameters and try again.")

                .WriteEndElement()

                ' Two blank lines to help with spacing.
                .WriteElementString("P", "")
                .WriteElementString("P", "")

            Finally
                ' The reader stays Nothing when no category was chosen, hence the check.
                If Not rdrAdvancedSearch Is Nothing Then
                    rdrAdvancedSearch.Close()
                End If

            End Try

            ' End of the results Content object
            .WriteEndElement()

            ' The writer buffers its output. Without this Flush the last elements would not yet be
            ' in the stream read below.
            .Flush()

        End With

        ' Return the results
        StreamFlipper.Flush()
        ' Writing leaves the stream position at the end. Without rewinding, ReadToEnd would return
        ' an empty string.
        StreamFlipper.Position = 0
        SR = New StreamReader(StreamFlipper)
        Return SR.ReadToEnd

    End Function


    ' Users are displayed with product details if the user requested a key-word search against a specific product.
    Private Function Response_ProductDetails(ByVal queryTerm As String, _
                                                ByVal applicationName As String) As String

        Dim StreamFlipper As New MemoryStream
        Dim SR As StreamReader
        Dim XTW As XmlTextWriter
        Dim rdrProducts As OleDbDataReader
        XTW = New XmlTextWriter(StreamFlipper, Nothing)

        rdrProducts = Utils.GetData_ProductDetails(queryTerm)

        ' Every matching row gets its own Content block. When no row matches, nothing is written
        ' and an empty string is returned, which tells Query to try the category search.
        Do While rdrProducts.Read
            With XTW
                .WriteStartElement("Content", "urn:Microsoft.Search.Response.Content")
                .WriteStartElement("P")
                .WriteStartElement("Char")
                .WriteAttributeString("bold", "true")
                .WriteString(CStr(rdrProducts("ModelName")))
                .WriteEndElement()
                .WriteStartElement("Char")
                .WriteAttributeString("light", "true")
                .WriteString(" (" & rdrProducts("ModelNumber") & ")")
                .WriteEndElement()
                .WriteEndElement()

                .WriteElementString("P", CStr(rdrProducts("Description")))

                .WriteElementString("HorizontalRule", "")

                .WriteStartElement("Image")
                ' The image is expected at images/<ModelNumber>.gif under the HTTP path; a
                ' ModelNumber of "X100" gives ".../images/X100.gif".
                .WriteAttributeString("source", Utils.GetHTTPPath() & "images/" & rdrProducts("ModelNumber") & ".gif")
                .WriteEndElement()

                .WriteElementString("HorizontalRule", "")

                ' Additional details for this product.
                .WriteStartElement("Tabular")
                .WriteAttributeString("title", "Additional Product Details")

                .WriteStartElement("Record")
                .WriteElementString("Name", "Unit Cost")
                ' Format with "Currency" uses the server's current culture for the symbol and
                ' separators.
                .WriteElementString("Value", Format(rdrProducts("UnitCost"), "Currency"))
                .WriteEndElement()

                .WriteStartElement("Record")
                .WriteElementString("Name", "Units In Stock")
                .WriteElementString("Value", CStr(rdrProducts("UnitsInStock")))
                .WriteEndElement()

                .WriteStartElement("Record")
                .WriteElementString("Name", "Product Category")
                .WriteElementString("Value", CStr(rdrProducts("CategoryName")))

                ' This Actions element sits inside the Product Category record, so the action
                ' belongs to that row. Its query is the category name, which Query tries first as
                ' product details and then as a category.
                .WriteStartElement("Actions")
                .WriteStartElement("NewQuery")
                .WriteAttributeString("query", CStr(rdrProducts("CategoryName")))
                .WriteElementString("Text", "View Category Details")
                .WriteEndElement()
                .WriteEndElement()

                .WriteEndElement()

                .WriteStartElement("Record")
                .WriteElementString("Name", "Model Number")
                .WriteElementString("Value", CStr(rdrProducts("ModelNumber")))
                .WriteEndElement()

                .WriteEndElement()

                ' If this is Word or Powerpoint or Excel, add a Line item to this object *only*
                ' so that the user has the ability to insert this tabular object directly into
                ' their document.  This will insert the "PRODUCT NAME" object (see the clsUtils
                ' and clsValueSets for more details)
                Select Case applicationName
                    ' Only these four application names receive the insertable Line; any other
                    ' host gets the details without it.
                    Case "Microsoft Word", "Microsoft Excel", "Microsoft Office Word", "Microsoft Office Excel"
                        .WriteStartElement("Line")
                        .WriteStartElement("Actions")
                        ' Create the custom XML product to the "Line"s Action area. 
                        ' Note that "Insert" or "Copy" don't work correctly here.
                        .WriteStartElement("Custom")
                        ' Declares the pn prefix on the Custom element so the raw pn:ProductName
                        ' element written next is bound to this namespace. WriteRaw does not
                        ' declare it.
                        .WriteAttributeString("xmlns:pn", "urn:schemas-microsoft-com.office11demos.ProductAnalysis")
                        .WriteRaw("<pn:ProductName ProductID='" & rdrProducts("ProductID") & "' CategoryID='" & rdrProducts("CategoryID") & "'>" & rdrProducts("ModelNumber") & "</pn:ProductName>")
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndElement()
                End Select

                ' Related products are also listed based on the Category ID ... just so the user
                ' knows that there are a bit more information out there.  Only give the top 2 products
                ' that are selected as "Top Products" although you could list all of them if you wanted
                ' to.
                Dim rdrTopProducts As OleDbDataReader
                ' The heading is written and closed even when the category has no top products.
                .WriteStartElement("Heading")
                .WriteAttributeString("collapsed", "true")
                .WriteElementString("Text", "Related Products")

                ' CategoryID must convert to Integer; a DBNull value makes CInt throw and the call
                ' fails.
                rdrTopProducts = Utils.GetData_ProductsTopList(CInt(rdrProducts("CategoryID")))

                Do While rdrTopProducts.Read
                    .WriteStartElement("NewQuery")
                    .WriteAttributeString("query", rdrTopProducts("ModelNumber"))
                    .WriteElementString("Text", rdrTopProducts("ModelNumber") & " - " & rdrTopProducts("ModelName"))
                    .WriteEndElement()
                Loop
                .WriteEndElement()

                If Not rdrTopProducts Is Nothing Then
                    rdrTopProducts.Close()
                End If

                .WriteElementString("HorizontalRule", "")

                ' Lead the user to the all encompassing Advanced Product Search if they
                ' choose to go in that direction....
                .WriteStartElement("NewQuery")
                .WriteAttributeString("query", "Advanced Product Search")
                .WriteElementString("Text", "Advanced product search ...")
                .WriteEndElement()
                
                ' Closes the Content block opened for this row.
                .WriteEndElement()

                .Flush()

            End With

        Loop

        If Not rdrProducts Is Nothing Then
            rdrProducts.Close()
        End If

        StreamFlipper.Flush()
        StreamFlipper.Position = 0
        SR = New StreamReader(StreamFlipper)
        Return SR.ReadToEnd

    End Function


    'The document added to the clipboard will list summary information on each product listed.
    ' If there are more than one product for a given category, well use the Collapsible Heading command
    ' in the xml results to display the summaries of all of the search results at the same time.
    Private Function Response_ProductSummaryForCategory(ByVal queryTerm As String) As String

        Dim StreamFlipper As New MemoryStream
        Dim SR As StreamReader
        Dim XTW As New XmlTextWriter(StreamFlipper, Nothing)
        Dim rdrCategory As OleDbDataReader

        ' Every category row matching the term produces its own Content block. No match returns an
        ' empty string, which sends Query on to the keyword search.
        rdrCategory = Utils.GetData_DataCategorySearch(queryTerm)

        Do While rdrCategory.Read

            With XTW
                .WriteStartElement("Content", "urn:Microsoft.Search.Response.Content")
                .WriteElementString("HorizontalRule", "")
                .WriteStartElement("P")
                .WriteStartElement("Char")
                .WriteAttributeString("bold", "true")
                .WriteAttributeString("italic", "true")
                .WriteString("Products for category " & UCase(rdrCategory("CategoryName")))

                .WriteEndElement()
                .WriteEndElement()

                Dim rdrProducts As OleDbDataReader
                .WriteStartElement("Heading")
                .WriteAttributeString("collapsed", "true")

                ' Products are fetched by the ID of the matched category, not by the query text.
                rdrProducts = Utils.GetData_DataProductsForCategoryID(CInt(rdrCategory("CategoryID")))

                Do While rdrProducts.Read

                    ' Each product is a nested Heading inside the collapsed category heading
                    ' opened above.
                    .WriteStartElement("Heading")

                    .WriteAttributeString("collapsible", "true")

                    .WriteElementString("Text", CStr(rdrProducts("ModelName")))

                    .WriteElementString("P", CStr(rdrProducts("Description")))

                    .WriteStartElement("P")
                    .WriteStartElement("Char")
                    .WriteAttributeString("bold", "true")
                    .WriteString("Product Price: ")
                    .WriteEndElement()
                    .WriteElementString("Char", Format(rdrProducts("UnitCost"), "Currency"))
                    .WriteEndElement()

                    .WriteStartElement("NewQuery")
                    .WriteAttributeString("query", CStr(rdrProducts("ModelNumber")))
                    .WriteElementString("Text", "Product Details ...")
                    .WriteEndElement()

                    .WriteStartElement("Actions")
                    .WriteStartElement("Insert")
                    .WriteElementString("Text", "Insert Summary")
                    .WriteEndElement()
                    .WriteStartElement("Copy")
                    .WriteElementString("Text", "Copy Summary")
                    .WriteEndElement()

                    ' This was the hardest acton to insert into this object.  The DATA action is complicated
                    ' and has very little documentation to it.  Refer to the COPY COLLAPSIBLE TEMPLATES documentaiton
                    ' to help with this action.  Basically, it wants you to know the HEADING summary, the main
                    ' content window and also the Children (which ive defined through the newquery's action.
                    .WriteElementString("Data", CStr(rdrProducts("ModelName")) & " - " & _
                                                    CStr(rdrProducts("Description")) & _
                                                " (Product Price: " & Format(rdrProducts("UnitCost"), "Currency") & ")")

                    .WriteEndElement()

                    ' Closes the product Heading. The two closes after the loop end the outer
                    ' Heading and the Content.
                    .WriteEndElement()

                Loop

                If Not rdrProducts Is Nothing Then
                    rdrProducts.Close()
                End If

                .WriteEndElement()
                .WriteEndElement()

                .Flush()

            End With

        Loop

        If Not rdrCategory Is Nothing Then
            rdrCategory.Close()
        End If

        StreamFlipper.Flush()
        StreamFlipper.Position = 0
        SR = New StreamReader(StreamFlipper)
        Return SR.ReadToEnd

    End Function

    ''' <summary>
    ''' Always returns a form and the advanced search link, even when the category list is empty.
    ''' </summary>
    Private Function Response_CategoryListAsForm(ByVal queryTerm As String) As String

        Dim rdrCategory As OleDbDataReader
        Dim StreamFlipper As New MemoryStream
        Dim SR As StreamReader
        Dim XTW As New XmlTextWriter(StreamFlipper, Nothing)

        With XTW
            .WriteStartElement("Form", "urn:Microsoft.Search.Response.Form")

            ' ============================================================
            ' This form is a Drop-down list (actually, it's a listbox
            ' object in DropDown="True" mode.
            ' Users will be able to select a new Product Category, and
            ' each time a selection is made from the drop down, it 
            ' will requery the Response_ProductSummaryForCategory
            ' function thus redisplaying the category summary for that
            ' newly selected category.
            ' ============================================================

            ' Start with the element that indicates that this object is a listbox
            .WriteStartElement("Listbox")
            ' DropDown = true indicates this object is a dropdown.
            .WriteAttributeString("dropDown", "true")
            ' This id must match the sp:ProductCategoryRequery name that Query looks for.
            .WriteAttributeString("id", "ProductCategoryRequery")
            .WriteAttributeString("action", "requery")

            .WriteElementString("Text", "Select a different product category: ")

            rdrCategory = Utils.GetData_CategoryList

            ' Add an option for each category with the proper attributes.
            Do While rdrCategory.Read

                .WriteStartElement("Option")
                ' The option id is the category name. It comes back as the requery text and
                ' becomes the new query, which the category search then matches. The selection
                ' test below ignores case.
                .WriteAttributeString("id", CStr(rdrCategory("CategoryName")))
                ' As we re-query the category summary, keep the same category
                ' selected as currently selected.
                If UCase(rdrCategory("CategoryName")) = UCase(queryTerm) Then .WriteAttributeString("selected", "true")
                .WriteElementString("Text", CStr(rdrCategory("CategoryName")))
                .WriteEndElement()
            Loop
            ' Close the Listbox object
            .WriteEndElement()
            '  This closes the Product Search FORM
            .WriteEndElement()

            ' Begin the responseConent object to enclose the category listing
            .WriteStartElement("Content", "urn:Microsoft.Search.Response.Content")
            ' Add a Lead In to the advanced search form.
            .WriteStartElement("NewQuery")
            .WriteAttributeString("query", "Advanced Product Search")
            .WriteElementString("Text", "Advanced product search ...")
            .WriteEndElement()
            ' Close the responseContent object 
            .WriteEndElement()

            .Flush()

        End With

        If Not rdrCategory Is Nothing Then
            rdrCategory.Close()
        End If

        StreamFlipper.Flush()
        StreamFlipper.Position = 0
        SR = New StreamReader(StreamFlipper)
        Return SR.ReadToEnd

    End Function


    ''' <summary>
    ''' Returns an empty string when no product matches, so Query falls through to the no-results
    ''' page. Exceptions are not caught here; the Finally only closes the reader, and the call
    ''' fails.
    ''' </summary>
    Private Function Response_ProductKeywordSearch(ByVal queryTerm As String) As String

        Dim StreamFlipper As New MemoryStream
        Dim SR As StreamReader
        Dim XTW As New XmlTextWriter(StreamFlipper, Nothing)
        Dim rdrProducts As OleDbDataReader
        Dim intRecordCount As Integer

        With XTW

            Try

                ' Create a key word search to check to see if this is a real
                ' key-word search that has not yet been specified
                intRecordCount = 0

                rdrProducts = Utils.GetData_ProductKeywordSearch(queryTerm)

                Do While rdrProducts.Read
                    intRecordCount = intRecordCount + 1
                    If intRecordCount = 1 Then
                        .WriteStartElement("Content", "urn:Microsoft.Search.Response.Content")
                        .WriteElementString("P", "Your search returned the following results:")
                        ' Close content results of beginning text
                        .WriteEndElement()
                    End If

                    ' Each result gets its own Content block, separate from the lead-in block
                    ' written for the first row.
                    .WriteStartElement("Content", "urn:Microsoft.Search.Response.Content")

                    .WriteStartElement("Heading")
                    .WriteAttributeString("collapsible", "true")
                    .WriteAttributeString("collapsed", "false")
                    .WriteElementString("Text", CStr(rdrProducts("ModelName")))

                    'name the search term in the description
                    .WriteStartElement("P")
                    ' Prefixing "" makes the argument a String concatenation of the field value.
                    WriteHighlightedText(XTW, "" & rdrProducts("Description"), queryTerm)
                    .WriteEndElement()

                    .WriteStartElement("P")
                    .WriteStartElement("Char")
                    .WriteAttributeString("bold", "true")
                    .WriteString("Product Price: ")
                    .WriteEndElement()
                    .WriteElementString("Char", Format(rdrProducts("UnitCost"), "Currency"))
                    .WriteEndElement()

                    ' Lead the user to the Product details for this specific search result.
                    .WriteStartElement("NewQuery")
                    .WriteAttributeString("query", CStr(rdrProducts("ModelNumber")))
                    .WriteElementString("Text", "Product Details ...")
                    .WriteEndElement()

                    ' Create the actions list for the results - insert and copy 
                    ' this summary to the Office XP applications
                    .WriteStartElement("Actions")
                    .WriteStartElement("Insert")
                    .WriteElementString("Text", "Insert Summary")
                    .WriteEndElement()
                    .WriteStartElement("Copy")
                    .WriteElementString("Text", "Copy Summary")
                    .WriteEndElement()
                    .WriteElementString("Data", rdrProducts("ModelName") & " - " & rdrProducts("Description") & " (Product Price: " & Format(rdrProducts("UnitCost"), "Currency") & ")")
                    .WriteEndElement()

                    ' End of the Heading object
                    .WriteEndElement()

                    ' End of the results Content object
                    .WriteEndElement()

                Loop

                ' The count line is written only when rows were found, so the return value stays
                ' empty otherwise.
                If Not intRecordCount = 0 Then
                    ' Continue the Content Results thread for the closing statement of the 
                    ' total number of products returned.
                    .WriteStartElement("Content", "urn:Microsoft.Search.Response.Content")
                    .WriteElementString("P", "Your search returned " & intRecordCount & " products.")
                    ' End of this Content result thread
                    .WriteEndElement()
                End If

            Finally

                If Not rdrProducts Is Nothing Then
                    rdrProducts.Close()
                End If

            End Try

            .Flush()

        End With

        StreamFlipper.Flush()
        StreamFlipper.Position = 0
        SR = New StreamReader(StreamFlipper)
        Return SR.ReadToEnd

    End Function

    ''' <summary>
    ''' Writes text into the open element and wraps each case-insensitive match of term in a bold,
    ''' italic, underlined Char. For example, text "Red pen and red ink" with term "red" gives a
    ''' Char "red", then plain " pen and ", then a Char "red", then plain " ink". The highlighted
    ''' run uses the casing of term, not the casing of text.
    ''' </summary>
    Private Sub WriteHighlightedText(ByVal writer As XmlTextWriter, ByVal text As String, ByVal term As String)
        ' InStr and Mid count from 1, so 1 is the first character of text.
        Dim intStart As Integer = 1
        Dim intPos As Integer
        ' An empty term would match at intStart every time without moving intStart forward, so the
        ' loop would never end. With no term the whole text is written plain.
        If term <> "" Then
            intPos = InStr(intStart, text, term, CompareMethod.Text)
            Do While intPos > 0
                writer.WriteString(Mid(text, intStart, intPos - intStart))
                writer.WriteStartElement("Char")
                writer.WriteAttributeString("italic", "true")
                writer.WriteAttributeString("underline", "true")
                writer.WriteAttributeString("bold", "true")
                writer.WriteString(term)
                writer.WriteEndElement()
                ' The search resumes just past the match. In the example, the match at 1 with
                ' length 3 moves intStart to 4, and the next search finds 13.
                intStart = intPos + Len(term)
                intPos = InStr(intStart, text, term, CompareMethod.Text)
            Loop
        End If
        ' Writes the tail after the last match, or the whole text when nothing matched. Mid past
        ' the end yields an empty string.
        writer.WriteString(Mid(text, intStart))
    End Sub

    ' Categories and products are listed by category as well as some advanced suggestions
    ' for searching for valid information.
    Private Function Response_NoResults(ByVal queryTerm As String) As String

        Dim rdrCategory As OleDbDataReader
        Dim StreamFlipper As New MemoryStream
        Dim SR As StreamReader
        Dim XTW As New XmlTextWriter(StreamFlipper, Nothing)
        Dim rdrProducts As OleDbDataReader

        With XTW
            .WriteStartElement("Content", "urn:Microsoft.Search.Response.Content")
            .WriteStartElement("P")
            .WriteString("The search term ")
            .WriteStartElement("Char")
            .WriteAttributeString("bold", "true")
            ' WriteString escapes characters such as < and & in the user's text, so the fragment
            ' stays well-formed.
            .WriteString(queryTerm)
            .WriteEndElement()
            .WriteString(" returned no results. The following is a sample list of searchable terms:")
            .WriteEndElement()

            ' Create a heading to display all of the available categories
            .WriteStartElement("Heading")
            .WriteAttributeString("collapsed", "false")
            .WriteElementString("Text", "Categories")

            rdrCategory = Utils.GetData_CategoryList

            Do While rdrCategory.Read

                ' Add a new entry for each Category
                .WriteStartElement("NewQuery")
                .WriteAttributeString("query", CStr(rdrCategory("CategoryName")))
                .WriteElementString("Text", CStr(rdrCategory("CategoryName")))
                .WriteEndElement()

            Loop

            ' Closes the Categories heading.
            .WriteEndElement()

            If Not rdrCategory Is Nothing Then
                rdrCategory.Close()
            End If

            ' Create a sub-heading to display all of the available products 
            ' under that category.
            .WriteStartElement("Heading")
            .WriteAttributeString("collapsed", "false")
            .WriteElementString("Text", "Products By Category")

            ' The category list is queried a second time because the first reader was closed
            ' above, and a data reader can only be read forward once.
            rdrCategory = Utils.GetData_CategoryList

            Do While rdrCategory.Read
                .WriteStartElement("Heading")
                .WriteAttributeString("collapsed", "true")
                .WriteElementString("Text", CStr(rdrCategory("CategoryName")))

                ' Products here come from the top-products list for each category, not the full
                ' list.
                rdrProducts = Utils.GetData_ProductsTopList(CInt(rdrCategory("CategoryID")))

                Do While rdrProducts.Read
                    .WriteStartElement("NewQuery")
                    .WriteAttributeString("query", rdrProducts("ModelNumber"))
                    .WriteElementString("Text", rdrProducts("ModelNumber") & " - " & rdrProducts("ModelName"))
                    .WriteEndElement()
                Loop
                rdrProducts.Close()
                ' Closes the per-category heading before the next category is read.
                .WriteEndElement()

            Loop
            ' Closes the Products By Category heading.
            .WriteEndElement()

            If Not rdrCategory Is Nothing Then
                rdrCategory.Close()
            End If

            ' Lead the user to the all encompassing Advanced Product Search if they
            ' choose to go in that direction....
            .WriteStartElement("NewQuery")
            .WriteAttributeString("query", "Advanced Product Search")
            .WriteElementString("Text", "Advanced product search ...")
            .WriteEndElement()
            .WriteElementString("HorizontalRule", "")

            .WriteStartElement("P")
            .WriteStartElement("Char")
            .WriteAttributeString("bold", "true")
            .WriteString("Powered by TaldeZa.com!")
            .WriteEndElement()
            .WriteEndElement()

            ' Display the message and close the RESULTS content object
            .WriteElementString("P", "Congratulations, you have successfully infiltrated TaldeZa.com! TaldeZa is a fictitious 'click and mortar' retailer that sells ultra-cool spy gear on its Web site. A lighthearted look at some very serious requirements, the TaldeZa Product Information Research Pane demonstrates how extraordinarily simple it is to create powerful research tool for users. Also check out other TaldeZa samples at www.TaldeZa.com.")
            ' Closes the Content block opened at the start.
            .WriteEndElement()

            .Flush()

        End With

        StreamFlipper.Flush()
        StreamFlipper.Position = 0
        SR = New StreamReader(StreamFlipper)
        Return SR.ReadToEnd

    End Function

    <WebMethod()> _
    Public Function [Status]() As String
        ' Always answers "SUCCESS" without touching the data or the template file.
        Return "SUCCESS"
    End Function

End Class

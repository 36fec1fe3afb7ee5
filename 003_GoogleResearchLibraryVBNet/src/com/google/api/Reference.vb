' Client proxy and data types for a SOAP search service. GoogleSearchService offers three
' RPC-encoded operations: cached page, spelling suggestion and search. Each operation is a
' blocking call plus a Begin/End pair that runs the same request asynchronously. All of them go
' through the base class Invoke, BeginInvoke and EndInvoke, passing the operation name and an
' argument array. GoogleSearchResult, ResultElement and DirectoryCategory are plain public-field
' classes that the SOAP serializer fills by matching element names in the reply, so their field
' names and types must match the service's schema.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.google.api
    
    ''' <summary>
    ''' The binding name and namespace tie the proxy to the service description. SoapInclude
    ''' registers ResultElement with the serializer, so encoded result arrays are read back as that
    ''' type.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GoogleSearchBinding", [Namespace]:="urn:GoogleSearch"),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(ResultElement))>  _
    Public Class GoogleSearchService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Endpoint used by every call. Assigning Url after construction sends later calls to a
            ' different address.
            Me.Url = "http://api.google.com/search/beta2"
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:GoogleSearchAction", RequestNamespace:="urn:GoogleSearch", ResponseNamespace:="urn:GoogleSearch")>  _
        Public Function doGetCachedPage(ByVal key As String, ByVal url As String) As <System.Xml.Serialization.SoapElementAttribute("return", DataType:="base64Binary")> Byte()
            ' Invoke serializes the array in parameter order under the operation name. It returns
            ' the reply values with the return value first, hence results(0).
            Dim results() As Object = Me.Invoke("doGetCachedPage", New Object() {key, url})
            ' The base64Binary marking on the return makes the serializer decode the reply into
            ' raw bytes.
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        Public Function BegindoGetCachedPage(ByVal key As String, ByVal url As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking. The returned IAsyncResult must be passed
            ' to the matching End method to get the result or any fault.
            Return Me.BeginInvoke("doGetCachedPage", New Object() {key, url}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EnddoGetCachedPage(ByVal asyncResult As System.IAsyncResult) As Byte()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:GoogleSearchAction", RequestNamespace:="urn:GoogleSearch", ResponseNamespace:="urn:GoogleSearch")>  _
        Public Function doSpellingSuggestion(ByVal key As String, ByVal phrase As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Same pattern as the cached-page call, with the suggestion returned as a string.
            Dim results() As Object = Me.Invoke("doSpellingSuggestion", New Object() {key, phrase})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BegindoSpellingSuggestion(ByVal key As String, ByVal phrase As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("doSpellingSuggestion", New Object() {key, phrase}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EnddoSpellingSuggestion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:GoogleSearchAction", RequestNamespace:="urn:GoogleSearch", ResponseNamespace:="urn:GoogleSearch")>  _
        Public Function doGoogleSearch(ByVal key As String, ByVal q As String, ByVal start As Integer, ByVal maxResults As Integer, ByVal filter As Boolean, ByVal restrict As String, ByVal safeSearch As Boolean, ByVal lr As String, ByVal ie As String, ByVal oe As String) As <System.Xml.Serialization.SoapElementAttribute("return")> GoogleSearchResult
            ' All ten arguments are sent every time, in this order, so callers pass empty strings
            ' for unused options rather than leaving them out.
            Dim results() As Object = Me.Invoke("doGoogleSearch", New Object() {key, q, start, maxResults, filter, restrict, safeSearch, lr, ie, oe})
            Return CType(results(0),GoogleSearchResult)
        End Function
        
        '''<remarks/>
        Public Function BegindoGoogleSearch(ByVal key As String, ByVal q As String, ByVal start As Integer, ByVal maxResults As Integer, ByVal filter As Boolean, ByVal restrict As String, ByVal safeSearch As Boolean, ByVal lr As String, ByVal ie As String, ByVal oe As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("doGoogleSearch", New Object() {key, q, start, maxResults, filter, restrict, safeSearch, lr, ie, oe}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EnddoGoogleSearch(ByVal asyncResult As System.IAsyncResult) As GoogleSearchResult
            ' EndInvoke waits for the reply if it has not arrived yet and raises any SOAP fault
            ' here rather than in the Begin call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),GoogleSearchResult)
        End Function
    End Class
    
    ''' <summary>
    ''' Fields are filled by name from the reply. The query service reads
    ''' estimatedTotalResultsCount, resultElements and searchTime.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("GoogleSearchResult", "urn:GoogleSearch")>  _
    Public Class GoogleSearchResult
        
        '''<remarks/>
        Public documentFiltering As Boolean
        
        '''<remarks/>
        Public searchComments As String
        
        '''<remarks/>
        Public estimatedTotalResultsCount As Integer
        
        '''<remarks/>
        Public estimateIsExact As Boolean
        
        '''<remarks/>
        Public resultElements() As ResultElement
        
        '''<remarks/>
        Public searchQuery As String
        
        '''<remarks/>
        Public startIndex As Integer
        
        '''<remarks/>
        Public endIndex As Integer
        
        '''<remarks/>
        Public searchTips As String
        
        '''<remarks/>
        Public directoryCategories() As DirectoryCategory
        
        '''<remarks/>
        Public searchTime As Double
    End Class
    
    ''' <summary>
    ''' One hit. The query service passes title, snippet and summary through StripHtml and writes
    ''' URL as the link.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("ResultElement", "urn:GoogleSearch")>  _
    Public Class ResultElement
        
        '''<remarks/>
        Public summary As String
        
        '''<remarks/>
        Public URL As String
        
        '''<remarks/>
        Public snippet As String
        
        '''<remarks/>
        Public title As String
        
        '''<remarks/>
        Public cachedSize As String
        
        '''<remarks/>
        Public relatedInformationPresent As Boolean
        
        '''<remarks/>
        Public hostName As String
        
        '''<remarks/>
        Public directoryCategory As DirectoryCategory
        
        '''<remarks/>
        Public directoryTitle As String
    End Class
    
    ''' <summary>
    ''' Category data nested both in the overall result and in each hit.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("DirectoryCategory", "urn:GoogleSearch")>  _
    Public Class DirectoryCategory
        
        '''<remarks/>
        Public fullViewableName As String
        
        '''<remarks/>
        Public specialEncoding As String
    End Class
End Namespace

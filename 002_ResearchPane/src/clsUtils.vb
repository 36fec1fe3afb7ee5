''' <summary>
''' The application's paths and the queries against its product data store
''' (App_Data/ResearchPane.db, made from App_Data/ResearchPane.sql). Each GetData_ call opens its
''' own connection, which closes with the reader it returns.
''' </summary>
Public Class clsUtils

    Private Const ProductQuery As String = "SELECT p.ProductID, p.CategoryID, c.CategoryName, p.ModelNumber, p.ModelName, " & _
        "p.Description, p.UnitCost, p.UnitsInStock FROM Products p INNER JOIN Categories c ON c.CategoryID = p.CategoryID"

    ''' <summary>
    ''' The application's folder, with no separator at the end.
    ''' </summary>
    Public Function GetCurrentPath() As String
        Return HttpContext.Current.Server.MapPath(HttpContext.Current.Request.ApplicationPath)
    End Function

    ''' <summary>
    ''' The application's URL, ending in "/".
    ''' </summary>
    Public Function GetHTTPPath() As String
        With HttpContext.Current.Request
            Return .Url.GetLeftPart(UriPartial.Authority) & .ApplicationPath & "/"
        End With
    End Function

    Public Function GetData_CategoryList() As OleDbDataReader
        Return GetData("SELECT CategoryID, CategoryName FROM Categories ORDER BY CategoryName")
    End Function

    ''' <summary>
    ''' The product whose model number is the term.
    ''' </summary>
    Public Function GetData_ProductDetails(ByVal modelNumber As String) As OleDbDataReader
        Return GetData(ProductQuery & " WHERE p.ModelNumber = ?", modelNumber)
    End Function

    ''' <summary>
    ''' The category whose name is the term.
    ''' </summary>
    Public Function GetData_DataCategorySearch(ByVal categoryName As String) As OleDbDataReader
        Return GetData("SELECT CategoryID, CategoryName FROM Categories WHERE CategoryName = ?", categoryName)
    End Function

    Public Function GetData_DataProductsForCategoryID(ByVal categoryID As Integer) As OleDbDataReader
        Return GetData(ProductQuery & " WHERE p.CategoryID = ? ORDER BY p.ModelName", categoryID)
    End Function

    ''' <summary>
    ''' The category's top two products.
    ''' </summary>
    Public Function GetData_ProductsTopList(ByVal categoryID As Integer) As OleDbDataReader
        Return GetData(ProductQuery & " WHERE p.CategoryID = ? ORDER BY p.ProductID LIMIT 2", categoryID)
    End Function

    ''' <summary>
    ''' The products whose description holds the term.
    ''' </summary>
    Public Function GetData_ProductKeywordSearch(ByVal keyword As String) As OleDbDataReader
        Return GetData(ProductQuery & " WHERE p.Description LIKE ? ORDER BY p.ModelName", "%" & keyword & "%")
    End Function

    ''' <summary>
    ''' The products of the category ("All" for every one) within the prices given as numbers,
    ''' only those in stock when inStock is set.
    ''' </summary>
    Public Function GetData_DataProductsAdvancedSearch(ByVal category As String, ByVal lowPrice As String, _
                                                       ByVal highPrice As String, ByVal inStock As Boolean) As OleDbDataReader
        Dim strSQL As String = ProductQuery & " WHERE 1 = 1"
        Dim values As New ArrayList
        If category <> "All" Then strSQL &= " AND c.CategoryName = ?" : values.Add(category)
        If IsNumeric(lowPrice) Then strSQL &= " AND p.UnitCost >= ?" : values.Add(CDbl(lowPrice))
        If IsNumeric(highPrice) Then strSQL &= " AND p.UnitCost <= ?" : values.Add(CDbl(highPrice))
        If inStock Then strSQL &= " AND p.UnitsInStock > 0"
        Return GetData(strSQL & " ORDER BY p.ModelName", values.ToArray())
    End Function

    Private Function GetData(ByVal strSQL As String, ByVal ParamArray values() As Object) As OleDbDataReader
        Dim connection As New OleDbConnection("Data Source=" & GetCurrentPath() & "/App_Data/ResearchPane.db")
        Dim command As New OleDbCommand(strSQL, connection)
        For Each value As Object In values
            command.Parameters.AddWithValue("?", value)
        Next
        connection.Open()
        Return command.ExecuteReader()
    End Function

End Class

Option Strict On
Option Explicit On 

Imports System.Web
Imports System.Web.Services
Imports System
Imports System.ComponentModel
Imports System.Xml

''' <summary>
''' Same namespace as QueryProcessor. Returns the paths the pane uses for later calls.
''' </summary>
<WebService(Namespace:="urn:Microsoft.Search")> Public Class ResearchRegistration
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
        MyBase.Dispose(disposing)
    End Sub

#End Region

    <WebMethod()> Public Function Registration(ByVal registrationXml As String) As String

        ' Folder of this .asmx. A missing RegistrationResponse.xml is not caught here and surfaces
        ' as a SOAP fault.
        Dim PhysicalPath As String = HttpContext.Current.Server.MapPath(".")
        ' Ends with "/", so service file names are appended directly below.
        Dim HttpPath As String = System.Configuration.ConfigurationSettings.AppSettings("ServerPath") & HttpContext.Current.Request.ApplicationPath & "/"
        Dim RegistrationResponse As XmlDocument = New XmlDocument
        RegistrationResponse.Load(PhysicalPath & "\\RegistrationResponse.xml")

        Dim namespaceManager As XmlNamespaceManager = New XmlNamespaceManager(RegistrationResponse.NameTable)
        namespaceManager.AddNamespace("ns", "urn:Microsoft.Search.Registration.Response")

        ' QueryPath, RegistrationPath and AboutPath must all exist in the template. A missing one
        ' returns Nothing, and the assignment then throws.
        Dim QueryPath As XmlNode = RegistrationResponse.SelectSingleNode("//ns:QueryPath", namespaceManager)
        ' Points queries back at this application, so searches go to Query.asmx on the same
        ' server.
        QueryPath.InnerText = HttpPath & "Query.asmx"

        Dim registrationPath As XmlNode = RegistrationResponse.SelectSingleNode("//ns:RegistrationPath", namespaceManager)
        registrationPath.InnerText = HttpPath & "Registration.asmx"

        Dim aboutPath As XmlNode = RegistrationResponse.SelectSingleNode("//ns:AboutPath", namespaceManager)
        aboutPath.InnerText = HttpPath & "about.asmx"

        Return (RegistrationResponse.InnerXml)

    End Function

End Class

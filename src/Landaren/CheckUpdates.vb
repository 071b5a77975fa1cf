Namespace Landaren

    ''' <summary>
    ''' Client of the vendor's update web service, in the form a web reference generates. Its
    ''' address is the setting uMarkV3_Landaren_CheckUpdates, read from the program's .config file.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="CheckUpdatesSoap", [Namespace]:="http://tempuri.org/")>
    Public Class CheckUpdates
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Me.Url = My.Settings.uMarkV3_Landaren_CheckUpdates
        End Sub

        ''' <summary>
        ''' The latest version of the product, "" when the service does not know the product.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetLatestVersion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function GetLatestVersion(ByVal productName As String) As String
            Dim Results() As Object = Me.Invoke("GetLatestVersion", New Object() {productName})
            Return CType(Results(0), String)
        End Function

    End Class

End Namespace

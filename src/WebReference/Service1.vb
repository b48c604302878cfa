' SOAP client proxy for a remote method that returns customer rows as a DataSet for a given dealer
' and showroom. The constructor picks the endpoint. The synchronous call and the Begin/End pair
' both send the same operation name, passing the two integers in that order.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WebReference
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="http://tempuri.org/WebService2/Service1")>  _
    Public Class Service1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' An appSettings entry under this key overrides the endpoint; when the key is absent,
            ' the built-in default address is used.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("lanvoNia.WebReference.Service1")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = urlSetting
            Else
                Me.Url = "http://203.0.113.10/obreNor_Export_WebService1/Service1.asmx"
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WebService2/Service1/get_ObrenorData", RequestNamespace:="http://tempuri.org/WebService2/Service1", ResponseNamespace:="http://tempuri.org/WebService2/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function get_ObrenorData(ByVal Dealer_id As Integer, ByVal Showroom_id As Integer) As System.Data.DataSet
            ' Invoke serializes the arguments into a SOAP request to Url, waits for the reply, and
            ' returns the response values; element 0 is the method's result.
            Dim results() As Object = Me.Invoke("get_ObrenorData", New Object() {Dealer_id, Showroom_id})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of the same call; the IAsyncResult returned here must be passed to
        ''' Endget_ObrenorData to get the DataSet.
        ''' </summary>
        Public Function Beginget_ObrenorData(ByVal Dealer_id As Integer, ByVal Showroom_id As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("get_ObrenorData", New Object() {Dealer_id, Showroom_id}, callback, asyncState)
        End Function
        
        Public Function Endget_ObrenorData(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            ' EndInvoke waits for the call begun by Beginget_ObrenorData to finish, and it throws
            ' if that call failed.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
    End Class
End Namespace

' Declares a WCF REST contract with a dedicated favicon endpoint and one GET and one POST
' operation that each capture the whole remaining path as content; every operation returns its
' reply as a raw Stream.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Security.Cryptography

<ServiceContract()>
Public Interface ISimpleWebService
    ''' <summary>
    ''' Declared first: Mono takes the first operation whose UriTemplate matches.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="/favicon.ico")>
    Function FavIcon() As Stream
    <OperationContract>
    <WebGet(UriTemplate:="/{*content}")>
    Function GetSimpleData(ByVal content As String) As Stream

    <OperationContract>
    <WebInvoke(UriTemplate:="/{*content}")>
    Function PostSimpleData(ByVal content As String) As Stream
End Interface

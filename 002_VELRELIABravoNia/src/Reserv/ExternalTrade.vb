Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Reserv
    
    ''' <summary>
    ''' Client of the V_1_0 bookings service (ExternalTrade.svc): the diners' bookings and their
    ''' cancellations over a date range. Same form as Hote.ExternalTrade, get only.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="ExternalTradeSoap", [Namespace]:="http://tempuri.org/"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ExternalTrade
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created once, on the first getAsync, and reused for every later async call.
        ''' </summary>
        Private getOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has set UseDefaultCredentials or the URL was not local at
        ''' construction; while False, moving Url off localhost clears the default credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowing Url setter; the base Url is still Nothing then, so the
            ' setter only stores the value.
            Me.Url = My.MySettings.Default.BravoNia_Reserv_ExternalTrade
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowing setter, which sets the flag to True;
                ' the next line puts it back to False so the default credentials count as
                ' automatic.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: built with a settings URL on localhost port 8080, the proxy has default
                ' credentials; setting Url to a remote host then turns them off, unless the caller
                ' had set UseDefaultCredentials.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        '''<remarks/>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any explicit assignment, even False, stops the Url setter from changing
                ' credentials later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event getCompleted As getCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IExternalTrade/get", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function [get](<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal identificationKey As String, ByVal from As Date, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal fromSpecified As Boolean, ByVal [to] As Date, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal toSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByRef message As getMessage) As <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true), System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals")> result()
            ' Invoke serializes the arguments in this order, leaving from and to out when their
            ' Specified flag is False; the reply comes back as the return value at index 0 and the
            ' ByRef message at index 1.
            Dim results() As Object = Me.Invoke("get", New Object() {identificationKey, from, fromSpecified, [to], toSpecified, message})
            message = CType(results(1),getMessage)
            Return CType(results(0),result())
        End Function
        
        '''<remarks/>
        Public Overloads Sub getAsync(ByVal identificationKey As String, ByVal from As Date, ByVal fromSpecified As Boolean, ByVal [to] As Date, ByVal toSpecified As Boolean, ByVal message As getMessage)
            Me.getAsync(identificationKey, from, fromSpecified, [to], toSpecified, message, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getAsync(ByVal identificationKey As String, ByVal from As Date, ByVal fromSpecified As Boolean, ByVal [to] As Date, ByVal toSpecified As Boolean, ByVal message As getMessage, ByVal userState As Object)
            If (Me.getOperationCompleted Is Nothing) Then
                Me.getOperationCompleted = AddressOf Me.OngetOperationCompleted
            End If
            ' An async call cannot return message by reference; the reply's message reaches
            ' getCompleted handlers through getCompletedEventArgs.message.
            Me.InvokeAsync("get", New Object() {identificationKey, from, fromSpecified, [to], toSpecified, message}, Me.getOperationCompleted, userState)
        End Sub
        
        Private Sub OngetOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the finished call's results and any error are dropped.
            If (Not (Me.getCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are passed on rather than thrown, so the handler's first
                ' read of Result raises them.
                RaiseEvent getCompleted(Me, New getCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing, or the empty string instance, counts as not local; the Url setter relies on
            ' this while the base Url is still unset.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw UriFormatException here.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
End Namespace

' Provides a SOAP client for a catering sales service, along with the XML-serializable types that
' carry sales data to and from it. ServiceCateringSales sends a SalesMessage, or a key plus a
' Filter query, over HTTP. It does this either as a blocking Invoke or through InvokeAsync, which
' later raises a completed event from a private callback. A SalesMessage holds CashRegister
' entries, each CashRegister holds CashCollection entries, and each CashCollection can hold Sale
' entries; XmlSerializer walks this tree when writing or reading the SOAP body. Value-typed
' members are paired with a Specified flag that decides whether their element is written, so
' callers must set both.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Conso
    
    ''' <summary>
    ''' SOAP proxy whose public methods each map to one operation, named by the action in its
    ''' SoapDocumentMethod attribute, with wrapped literal parameters. Credential handling depends
    ''' on whether the current URL is a local high-port address.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_IServiceCateringSales", [Namespace]:="http://tempuri.org/")>  _
    Public Class ServiceCateringSales
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Delegate handed to InvokeAsync for SendSales. It is created on the first SendSalesAsync
        ''' call and reused by every later call.
        ''' </summary>
        Private SendSalesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Same lazily created callback as above, used for GetSales calls.
        ''' </summary>
        Private GetSalesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once credentials were chosen by a caller or the initial URL was not local. While it
        ''' stays false, the Url setter may turn default credentials off when moving from a local
        ''' URL to a remote one.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Takes the URL from application settings. A local URL turns default credentials on but
        ''' leaves the explicit flag false, so a later switch to a remote URL can undo it. A remote
        ''' URL sets the flag true, so the Url setter never changes credentials afterwards.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.BravoNia_com_fenraren_ws_ServiceCateringSales
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the address can also reset credentials. Example:
        ''' the object is built on a localhost URL with port 8080 and then given a remote host;
        ''' default credentials go from true to false. Built on a remote URL, the same change leaves
        ''' credentials alone.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three must hold: the old URL is local, no caller has set credentials, and
                ' the new URL is not local. Each check calls IsLocalFileSystemWebService, which
                ' throws if a URL is not an absolute URI.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, so the explicit flag stays false and
                    ' later URL changes keep the same behaviour.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even of the current value, marks credentials as chosen by the caller.
        ''' After that the Url setter never changes them.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from OnSendSalesOperationCompleted once an asynchronous SendSales finishes,
        ''' whether it succeeded, failed or was cancelled.
        ''' </summary>
        Public Event SendSalesCompleted As SendSalesCompletedEventHandler
        
        Public Event GetSalesCompleted As GetSalesCompletedEventHandler
        
        ''' <summary>
        ''' Blocking call that sends the key and message, then returns the server's result array
        ''' from the first response slot. The array can be Nothing because the return value is
        ''' nullable. A server fault or transport failure surfaces as an exception thrown by Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IServiceCateringSales/SendSales", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendSales(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal identificationKey As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal objMessage As SalesMessage) As <System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationComm"& _ 
            "ercial.Services"),  _
         System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)> result()
            ' Invoke uses the operation name together with this method's own parameters to build
            ' the request. The array must therefore list the arguments in the same order as the
            ' parameters.
            Dim results() As Object = Me.Invoke("SendSales", New Object() {identificationKey, objMessage})
            Return CType(results(0),result())
        End Function
        
        Public Overloads Sub SendSalesAsync(ByVal identificationKey As String, ByVal objMessage As SalesMessage)
            Me.SendSalesAsync(identificationKey, objMessage, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState is handed back in the completed event's arguments and is the token CancelAsync
        ''' uses to find this call. Passing the same non-Nothing object for two calls that are
        ''' pending at once makes InvokeAsync reject the second.
        ''' </summary>
        Public Overloads Sub SendSalesAsync(ByVal identificationKey As String, ByVal objMessage As SalesMessage, ByVal userState As Object)
            If (Me.SendSalesOperationCompleted Is Nothing) Then
                Me.SendSalesOperationCompleted = AddressOf Me.OnSendSalesOperationCompleted
            End If
            Me.InvokeAsync("SendSales", New Object() {identificationKey, objMessage}, Me.SendSalesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when InvokeAsync completes. If no handler is attached to SendSalesCompleted, the
        ''' outcome, including any error, is silently dropped.
        ''' </summary>
        Private Sub OnSendSalesOperationCompleted(ByVal arg As Object)
            ' SendSalesCompletedEvent is the backing delegate that Visual Basic creates for the
            ' SendSalesCompleted event. It is Nothing while no handler is attached.
            If (Not (Me.SendSalesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies the results, error, cancelled flag and user state from the framework's
                ' arguments into the event's own argument type.
                RaiseEvent SendSalesCompleted(Me, New SendSalesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking query that sends only the key and the Filter. objMessage is output only:
        ''' whatever the caller passes is not sent and is replaced by the second response value. The
        ''' result array comes from the first response value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IServiceCateringSales/GetSales", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSales(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal identificationKey As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal search As Filter, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByRef objMessage As SalesMessage) As <System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationComm"& _ 
            "ercial.Services"),  _
         System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)> result()
            ' objMessage is deliberately absent here, because Invoke serializes only input values
            ' and returns output parameters after the return value.
            Dim results() As Object = Me.Invoke("GetSales", New Object() {identificationKey, search})
            ' Overwrites the caller's variable even when the server returns no message, in which
            ' case it becomes Nothing.
            objMessage = CType(results(1),SalesMessage)
            Return CType(results(0),result())
        End Function
        
        Public Overloads Sub GetSalesAsync(ByVal identificationKey As String, ByVal search As Filter)
            Me.GetSalesAsync(identificationKey, search, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy-callback pattern as SendSalesAsync. The returned SalesMessage arrives inside
        ''' the event arguments rather than through a ByRef parameter.
        ''' </summary>
        Public Overloads Sub GetSalesAsync(ByVal identificationKey As String, ByVal search As Filter, ByVal userState As Object)
            If (Me.GetSalesOperationCompleted Is Nothing) Then
                Me.GetSalesOperationCompleted = AddressOf Me.OnGetSalesOperationCompleted
            End If
            Me.InvokeAsync("GetSales", New Object() {identificationKey, search}, Me.GetSalesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetSalesCompleted only when a handler is attached. Otherwise the response is
        ''' discarded.
        ''' </summary>
        Private Sub OnGetSalesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSalesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSalesCompleted(Me, New GetSalesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call that was started with this same userState object.
        ''' Its completed event still fires, with the cancelled flag set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed string makes this constructor throw UriFormatException,
            ' which propagates to the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Top-level payload sent by SendSales and returned by GetSales. Its only content is the list
    ''' of cash registers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationComm"& _ 
        "ercial.Services.v1_1.contract")>  _
    Public Class SalesMessage
        
        Private cashRegisterListField() As CashRegister
        
        ''' <summary>
        ''' Items are written in a different XML namespace from the message itself. The namespace
        ''' strings must match the service's contract exactly, or the entries are ignored when read.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationComm"& _ 
            "ercial.Services.v1_1.datasContract.vente")>  _
        Public Property CashRegisterList() As CashRegister()
            Get
                Return Me.cashRegisterListField
            End Get
            Set
                Me.cashRegisterListField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One register's data within a SalesMessage, holding its own identity, document number and
    ''' list of collections.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationComm"& _ 
        "ercial.Services.v1_1.datasContract.vente")>  _
    Public Class CashRegister
        
        Private cashCollectionListField() As CashCollection
        
        Private documentNumberField As String
        
        Private identityField As String
        
        Private numberDayCashCollectionField As Integer
        
        Private numberDayCashCollectionFieldSpecified As Boolean
        
        ''' <summary>
        ''' A Nothing list is written as a nil element rather than left out, because IsNullable is
        ''' set.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Property CashCollectionList() As CashCollection()
            Get
                Return Me.cashCollectionListField
            End Get
            Set
                Me.cashCollectionListField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property DocumentNumber() As String
            Get
                Return Me.documentNumberField
            End Get
            Set
                Me.documentNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Identity() As String
            Get
                Return Me.identityField
            End Get
            Set
                Me.identityField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written only when NumberDayCashCollectionSpecified is True. Example: setting this to 3
        ''' while the flag stays False sends no element, and the service sees no value. When
        ''' reading, the serializer sets the flag to True only if the element was present.
        ''' </summary>
        Public Property NumberDayCashCollection() As Integer
            Get
                Return Me.numberDayCashCollectionField
            End Get
            Set
                Me.numberDayCashCollectionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML. The serializer uses it only to decide
        ''' whether NumberDayCashCollection is emitted.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property NumberDayCashCollectionSpecified() As Boolean
            Get
                Return Me.numberDayCashCollectionFieldSpecified
            End Get
            Set
                Me.numberDayCashCollectionFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One collection record of a cash register, holding amounts by payment kind, codes, counts,
    ''' dates and the individual sales. Every Decimal, Integer and Date member uses the same
    ''' Specified pairing as CashRegister.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationComm"& _ 
        "ercial.Services.v1_1.datasContract.vente")>  _
    Public Class CashCollection
        
        ''' <summary>
        ''' Each value field below is followed by its Specified flag. A value left at its default,
        ''' such as 0D, is still sent whenever its flag is True.
        ''' </summary>
        Private assetAmountField As Decimal
        
        Private assetAmountFieldSpecified As Boolean
        
        Private cashAmountField As Decimal
        
        Private cashAmountFieldSpecified As Boolean
        
        Private categoryCodeField As String
        
        Private checkAmountField As Decimal
        
        Private checkAmountFieldSpecified As Boolean
        
        Private creditCardAmountField As Decimal
        
        Private creditCardAmountFieldSpecified As Boolean
        
        Private customerAccountAmountField As Decimal
        
        Private customerAccountAmountFieldSpecified As Boolean
        
        Private destinationCodeField As String
        
        Private guestNumberField As Integer
        
        Private guestNumberFieldSpecified As Boolean
        
        Private htAmountField As Decimal
        
        Private htAmountFieldSpecified As Boolean
        
        ''' <summary>
        ''' A Date cannot be Nothing, so its flag is the only way to send no lock time.
        ''' </summary>
        Private lockDateTimeField As Date
        
        Private lockDateTimeFieldSpecified As Boolean
        
        Private loyaltyAmountField As Decimal
        
        Private loyaltyAmountFieldSpecified As Boolean
        
        Private lunchVoucherAmountField As Decimal
        
        Private lunchVoucherAmountFieldSpecified As Boolean
        
        Private saleDateField As Date
        
        Private saleDateFieldSpecified As Boolean
        
        ''' <summary>
        ''' May be Nothing, which is written as a nil element like the other nullable arrays.
        ''' </summary>
        Private saleListField() As Sale
        
        Private ttcAmountField As Decimal
        
        Private ttcAmountFieldSpecified As Boolean
        
        ''' <summary>
        ''' Example: setting AssetAmount to 12.50 without AssetAmountSpecified set to True sends
        ''' nothing for this field.
        ''' </summary>
        Public Property AssetAmount() As Decimal
            Get
                Return Me.assetAmountField
            End Get
            Set
                Me.assetAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AssetAmountSpecified() As Boolean
            Get
                Return Me.assetAmountFieldSpecified
            End Get
            Set
                Me.assetAmountFieldSpecified = value
            End Set
        End Property
        
        Public Property CashAmount() As Decimal
            Get
                Return Me.cashAmountField
            End Get
            Set
                Me.cashAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property CashAmountSpecified() As Boolean
            Get
                Return Me.cashAmountFieldSpecified
            End Get
            Set
                Me.cashAmountFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Reference-typed strings need no Specified flag; Nothing is written as a nil element
        ''' because IsNullable is set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property CategoryCode() As String
            Get
                Return Me.categoryCodeField
            End Get
            Set
                Me.categoryCodeField = value
            End Set
        End Property
        
        Public Property CheckAmount() As Decimal
            Get
                Return Me.checkAmountField
            End Get
            Set
                Me.checkAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property CheckAmountSpecified() As Boolean
            Get
                Return Me.checkAmountFieldSpecified
            End Get
            Set
                Me.checkAmountFieldSpecified = value
            End Set
        End Property
        
        Public Property CreditCardAmount() As Decimal
            Get
                Return Me.creditCardAmountField
            End Get
            Set
                Me.creditCardAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property CreditCardAmountSpecified() As Boolean
            Get
                Return Me.creditCardAmountFieldSpecified
            End Get
            Set
                Me.creditCardAmountFieldSpecified = value
            End Set
        End Property
        
        Public Property CustomerAccountAmount() As Decimal
            Get
                Return Me.customerAccountAmountField
            End Get
            Set
                Me.customerAccountAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property CustomerAccountAmountSpecified() As Boolean
            Get
                Return Me.customerAccountAmountFieldSpecified
            End Get
            Set
                Me.customerAccountAmountFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property DestinationCode() As String
            Get
                Return Me.destinationCodeField
            End Get
            Set
                Me.destinationCodeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' An Integer count that, like the amounts, is sent only when GuestNumberSpecified is True.
        ''' </summary>
        Public Property GuestNumber() As Integer
            Get
                Return Me.guestNumberField
            End Get
            Set
                Me.guestNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property GuestNumberSpecified() As Boolean
            Get
                Return Me.guestNumberFieldSpecified
            End Get
            Set
                Me.guestNumberFieldSpecified = value
            End Set
        End Property
        
        Public Property HtAmount() As Decimal
            Get
                Return Me.htAmountField
            End Get
            Set
                Me.htAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property HtAmountSpecified() As Boolean
            Get
                Return Me.htAmountFieldSpecified
            End Get
            Set
                Me.htAmountFieldSpecified = value
            End Set
        End Property
        
        Public Property LockDateTime() As Date
            Get
                Return Me.lockDateTimeField
            End Get
            Set
                Me.lockDateTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property LockDateTimeSpecified() As Boolean
            Get
                Return Me.lockDateTimeFieldSpecified
            End Get
            Set
                Me.lockDateTimeFieldSpecified = value
            End Set
        End Property
        
        Public Property LoyaltyAmount() As Decimal
            Get
                Return Me.loyaltyAmountField
            End Get
            Set
                Me.loyaltyAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property LoyaltyAmountSpecified() As Boolean
            Get
                Return Me.loyaltyAmountFieldSpecified
            End Get
            Set
                Me.loyaltyAmountFieldSpecified = value
            End Set
        End Property
        
        Public Property LunchVoucherAmount() As Decimal
            Get
                Return Me.lunchVoucherAmountField
            End Get
            Set
                Me.lunchVoucherAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property LunchVoucherAmountSpecified() As Boolean
            Get
                Return Me.lunchVoucherAmountFieldSpecified
            End Get
            Set
                Me.lunchVoucherAmountFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' After a response is read, SaleDateSpecified being False means the server sent no date
        ''' and this still holds Date's default value.
        ''' </summary>
        Public Property SaleDate() As Date
            Get
                Return Me.saleDateField
            End Get
            Set
                Me.saleDateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property SaleDateSpecified() As Boolean
            Get
                Return Me.saleDateFieldSpecified
            End Get
            Set
                Me.saleDateFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each Sale item is written under the element name taken from its type, inside the
        ''' SaleList wrapper.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Property SaleList() As Sale()
            Get
                Return Me.saleListField
            End Get
            Set
                Me.saleListField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Last amount field; it follows the same rule and is emitted only when TtcAmountSpecified
        ''' is True.
        ''' </summary>
        Public Property TtcAmount() As Decimal
            Get
                Return Me.ttcAmountField
            End Get
            Set
                Me.ttcAmountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Set this together with TtcAmount when building a request. When reading, it shows whether
        ''' the element was present in the response.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TtcAmountSpecified() As Boolean
            Get
                Return Me.ttcAmountFieldSpecified
            End Get
            Set
                Me.ttcAmountFieldSpecified = value
            End Set
        End Property
    End Class
    
End Namespace

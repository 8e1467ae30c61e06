Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Conso
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationCommer"& _ 
        "cial.Services.v1_1.datasContract.vente")>  _
    Partial Public Class Sale
        
        ''' <summary>
        ''' Sale carries its item as eight independent strings plus an array of SaleDetail lines.
        ''' Every string property is marked IsNullable, so a Nothing value is written as an element
        ''' flagged xsi:nil rather than being left out, and the receiving side sees the element
        ''' either way.
        ''' </summary>
        Private extraInfo1Field As String
        
        Private extraInfo2Field As String
        
        Private itemAttachmentCodeField As String
        
        Private itemAttachmentLabelField As String
        
        Private itemAttachmentTypeField As String
        
        Private itemCodeField As String
        
        Private itemLabelField As String
        
        Private itemTypeField As String
        
        ''' <summary>
        ''' Serialized as a wrapper element with one SaleDetail child per entry. Because the
        ''' XmlArray attribute sets IsNullable, Nothing produces a nil wrapper, while a zero-length
        ''' array produces an empty wrapper; the two cases reach the service differently.
        ''' </summary>
        Private saleDetailListField() As SaleDetail
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ExtraInfo1() As String
            Get
                Return Me.extraInfo1Field
            End Get
            Set
                ' The setter stores the value as given, with no trimming, length check or null
                ' check, so whatever is assigned is exactly what gets serialized.
                Me.extraInfo1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ExtraInfo2() As String
            Get
                Return Me.extraInfo2Field
            End Get
            Set
                ' Same plain storage as ExtraInfo1; the two extra fields are kept apart and are
                ' never combined or compared anywhere in this code.
                Me.extraInfo2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ItemAttachmentCode() As String
            Get
                Return Me.itemAttachmentCodeField
            End Get
            Set
                Me.itemAttachmentCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ItemAttachmentLabel() As String
            Get
                Return Me.itemAttachmentLabelField
            End Get
            Set
                Me.itemAttachmentLabelField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ItemAttachmentType() As String
            Get
                Return Me.itemAttachmentTypeField
            End Get
            Set
                Me.itemAttachmentTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ItemCode() As String
            Get
                Return Me.itemCodeField
            End Get
            Set
                ' No format or uniqueness rule is enforced here, so two Sale objects may carry the
                ' same ItemCode and both will be sent.
                Me.itemCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ItemLabel() As String
            Get
                Return Me.itemLabelField
            End Get
            Set
                Me.itemLabelField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ItemType() As String
            Get
                Return Me.itemTypeField
            End Get
            Set
                Me.itemTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArray(IsNullable:=true)>  _
        Public Property SaleDetailList() As SaleDetail()
            Get
                ' The getter hands back the stored array itself rather than a copy, so changing an
                ' element through the returned reference changes what this Sale will serialize
                ' next.
                Return Me.saleDetailListField
            End Get
            Set
                ' Replacing the array drops the previous one entirely; nothing merges old and new
                ' detail lines.
                Me.saleDetailListField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationCommer"& _ 
        "cial.Services.v1_1.datasContract.vente")>  _
    Partial Public Class SaleDetail
        
        ''' <summary>
        ''' quantityField starts at zero, and zero is also a legitimate quantity, which is why the
        ''' separate Specified flag below is needed to tell "not sent" apart from "sent as zero".
        ''' </summary>
        Private quantityField As Decimal
        
        ''' <summary>
        ''' XmlSerializer pairs a Boolean named after a member plus Specified with that member: when
        ''' the flag is False the Quantity element is omitted on output, and on input the serializer
        ''' sets it True only if the element was present.
        ''' </summary>
        Private quantityFieldSpecified As Boolean
        
        Private saleDetailTypeField As String
        
        ''' <summary>
        ''' Follows the same pattern as quantity: a decimal value paired with its own Specified
        ''' flag, both defaulting to zero and False.
        ''' </summary>
        Private ttcAmountField As Decimal
        
        Private ttcAmountFieldSpecified As Boolean
        
        ''' <summary>
        ''' The rate is stored as given, with no scaling between a fraction and a percentage;
        ''' whatever number is assigned is serialized unchanged.
        ''' </summary>
        Private tvaRateField As Decimal
        
        Private tvaRateFieldSpecified As Boolean
        
        '''<remarks/>
        Public Property Quantity() As Decimal
            Get
                Return Me.quantityField
            End Get
            Set
                ' Assigning Quantity does not touch QuantitySpecified. For example, setting
                ' Quantity to 2.5 while leaving the flag at its default False sends no Quantity
                ' element at all, so callers must set both.
                Me.quantityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property QuantitySpecified() As Boolean
            Get
                ' The XmlIgnore attribute keeps the flag itself out of the XML; it exists only to
                ' steer the serializer and to report, after reading a response, whether Quantity
                ' arrived.
                Return Me.quantityFieldSpecified
            End Get
            Set
                Me.quantityFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property SaleDetailType() As String
            Get
                ' SaleDetailType is a free string; nothing in this code restricts it to a fixed
                ' set of values.
                Return Me.saleDetailTypeField
            End Get
            Set
                Me.saleDetailTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TtcAmount() As Decimal
            Get
                Return Me.ttcAmountField
            End Get
            Set
                ' Like Quantity, setting this amount alone is not enough for it to be transmitted;
                ' TtcAmountSpecified must also be True.
                Me.ttcAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TtcAmountSpecified() As Boolean
            Get
                Return Me.ttcAmountFieldSpecified
            End Get
            Set
                Me.ttcAmountFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TvaRate() As Decimal
            Get
                Return Me.tvaRateField
            End Get
            Set
                ' TvaRate and TvaRateSpecified are independent, so the serializer writes this
                ' value only while TvaRateSpecified is True.
                Me.tvaRateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TvaRateSpecified() As Boolean
            Get
                Return Me.tvaRateFieldSpecified
            End Get
            Set
                Me.tvaRateFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationCommer"& _ 
        "cial.Services.v1_1.infrastructure.domain")>  _
    Partial Public Class Translation
        
        ''' <summary>
        ''' Translation holds a string pair, Isocode and Value, plus a Boolean Key whose presence is
        ''' tracked by KeySpecified; Filter embeds it as its SearchText.
        ''' </summary>
        Private isocodeField As String
        
        ''' <summary>
        ''' Because a Boolean defaults to False, a response without a Key element and one with Key
        ''' explicitly False both read back as False here; only KeySpecified distinguishes them.
        ''' </summary>
        Private keyField As Boolean
        
        Private keyFieldSpecified As Boolean
        
        Private valueField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Isocode() As String
            Get
                Return Me.isocodeField
            End Get
            Set
                Me.isocodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Key() As Boolean
            Get
                Return Me.keyField
            End Get
            Set
                ' Setting Key to True without also setting KeySpecified leaves the element out of
                ' the request, so the service never sees the True.
                Me.keyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property KeySpecified() As Boolean
            Get
                Return Me.keyFieldSpecified
            End Get
            Set
                Me.keyFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                ' The property is named Value, so inside this setter Me.valueField is the field
                ' and value is the incoming argument; VB matches names case-insensitively, and the
                ' Me prefix is what keeps them apart.
                Me.valueField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationCommer"& _ 
        "cial.Services.v1_1.infrastructure.domain")>  _
    Partial Public Class Filter
        
        ''' <summary>
        ''' Filter bounds a search with an optional From and To date, each gated by its Specified
        ''' flag, and narrows it by an internal code string and a Translation holding the search
        ''' text.
        ''' </summary>
        Private fromField As Date
        
        Private fromFieldSpecified As Boolean
        
        Private searchInternalCodeField As String
        
        Private searchTextField As Translation
        
        Private toField As Date
        
        Private toFieldSpecified As Boolean
        
        '''<remarks/>
        Public Property From() As Date
            Get
                ' An unset From returns DateTime.MinValue, the default of Date, so callers should
                ' check FromSpecified before treating the value as a real lower bound.
                Return Me.fromField
            End Get
            Set
                Me.fromField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property FromSpecified() As Boolean
            Get
                Return Me.fromFieldSpecified
            End Get
            Set
                ' Leaving FromSpecified False is the way to request an open lower bound: the From
                ' element is then not written.
                Me.fromFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property SearchInternalCode() As String
            Get
                Return Me.searchInternalCodeField
            End Get
            Set
                Me.searchInternalCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property SearchText() As Translation
            Get
                Return Me.searchTextField
            End Get
            Set
                ' SearchText holds a reference to a Translation object, not a copy, and Nothing is
                ' serialized as a nil element because of IsNullable.
                Me.searchTextField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property [To]() As Date
            Get
                ' The square brackets are required because To is a reserved word in VB; the
                ' serialized element name is still To.
                Return Me.toField
            End Get
            Set
                Me.toField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ToSpecified() As Boolean
            Get
                Return Me.toFieldSpecified
            End Get
            Set
                ' ToSpecified works like FromSpecified; setting only From and FromSpecified sends
                ' a range with no upper limit.
                Me.toFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationCommer"& _ 
        "cial.Services")>  _
    Partial Public Class result
        
        ''' <summary>
        ''' result is a message string plus an integer status with its Specified flag; it is the
        ''' element type returned by the Conso sales operations, whose completed-event arguments
        ''' below cast their first result to an array of it.
        ''' </summary>
        Private messageField As String
        
        Private statusField As Integer
        
        Private statusFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property status() As Integer
            Get
                ' status reads 0 both when the service sent 0 and when it sent nothing;
                ' statusSpecified tells the two cases apart after deserialization.
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property statusSpecified() As Boolean
            Get
                ' On a deserialized result this is True only when a status element was present in
                ' the response.
                Return Me.statusFieldSpecified
            End Get
            Set
                Me.statusFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Partial Public Class SendSalesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the objects the asynchronous call produced, in the order the response returned
        ''' them: index 0 is the operation's return value, and any later entries are returned out or
        ''' ByRef arguments.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend means only code in the same assembly can build these arguments; subscribers
        ''' receive them ready-made when the asynchronous call completes.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the error, the cancellation flag and the caller's state object,
            ' and it uses them in RaiseExceptionIfNecessary.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As result()
            Get
                ' RaiseExceptionIfNecessary throws when the call was cancelled or ended with an
                ' error, so reading Result on a failed call raises instead of returning stale or
                ' missing data; check Error and Cancelled first to avoid the exception.
                Me.RaiseExceptionIfNecessary
                ' The cast fails with an invalid cast exception if the first result is not a
                ' result array; a Nothing entry passes through as Nothing.
                Return CType(Me.results(0),result())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Partial Public Class GetSalesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Same construction as SendSalesCompletedEventArgs, but this operation returns two values,
        ''' so the results array is expected to have at least two entries.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As result()
            Get
                Me.RaiseExceptionIfNecessary
                ' Index 0 is the returned array of result objects, read under the same exception
                ' check as objMessage.
                Return CType(Me.results(0),result())
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property objMessage() As SalesMessage
            Get
                ' Each property checks for failure on its own, so reading objMessage on a
                ' cancelled call throws even if Result was never read.
                Me.RaiseExceptionIfNecessary
                ' Index 1 holds the message the service sent back alongside the result array; an
                ' array shorter than two entries makes this line throw an index-out-of-range
                ' exception.
                Return CType(Me.results(1),SalesMessage)
            End Get
        End Property
    End Class
End Namespace

Namespace Hote
    
    '''<remarks/>
    <System.Web.Services.WebServiceBindingAttribute(Name:="ExternalTradeSoap", [Namespace]:="http://tempuri.org/"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ExternalTrade
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first postAsync call and reused afterwards, so every asynchronous post
        ''' shares one delegate to OnpostOperationCompleted.
        ''' </summary>
        Private postOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has assigned UseDefaultCredentials, or when the constructor finds a
        ''' non-local URL; the Url setter reads it to decide whether it may turn default credentials
        ''' back off on its own.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings. This assignment runs through the
            ' shadowed Url setter while the base Url is still unset, so
            ' IsLocalFileSystemWebService sees no old URL, returns False, and credentials are not
            ' touched yet.
            Me.Url = My.MySettings.Default.BravoNia_Comptes_ExternalTrade
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowed UseDefaultCredentials setter, which
                ' sets the explicit flag to True; the next line must follow it to put the flag
                ' back to False, or the Url setter could never undo this automatic choice.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set as if the caller had chosen the
                ' credentials, which stops the Url setter from ever changing them automatically.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows replaces the base Url so that changing the endpoint can also adjust default
        ''' credentials; code holding the object as a SoapHttpClientProtocol reference reaches the
        ''' base property and skips this logic.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold. Example: the proxy was built for localhost on
                ' port 8080, so the constructor turned on default credentials with the flag False;
                ' assigning a URL whose host is another machine then makes the old URL local, the
                ' flag False and the new URL non-local, so default credentials are switched off
                ' before the move.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writing to MyBase rather than Me skips the shadowed setter, so the explicit
                    ' flag stays False and later URL changes are still judged the same way.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new URL is stored after the credential check, because the check has to
                ' compare against the previous value held in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment, True or False, is recorded as the
        ''' caller's explicit choice.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once set, the Url setter no longer overrides credentials, even if the endpoint
                ' later moves from localhost to a remote host.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event postCompleted As postCompletedEventHandler
        
        '''<remarks/>
        Public Event getCompleted As getCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IExternalTrade/post", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function post(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal identificationKey As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal message As postMessage) As <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true), System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals")> result()
            ' Invoke serializes the array entries in the order of the method's parameters, so the
            ' two values must stay in this order; a SOAP fault from the service surfaces here as
            ' an exception instead of a returned value.
            Dim results() As Object = Me.Invoke("post", New Object() {identificationKey, message})
            ' The first entry of the returned array is the operation's return value; post has no
            ' ByRef parameters, so no other entry is read.
            Return CType(results(0),result())
        End Function
        
        '''<remarks/>
        Public Overloads Sub postAsync(ByVal identificationKey As String, ByVal message As postMessage)
            ' Passes Nothing as the user state, so calls started through this overload cannot be
            ' told apart from one another by their state object or cancelled individually with
            ' CancelAsync.
            Me.postAsync(identificationKey, message, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub postAsync(ByVal identificationKey As String, ByVal message As postMessage, ByVal userState As Object)
            ' Lazily binds the completion callback once; later calls reuse the same delegate
            ' instead of creating a new one each time.
            If (Me.postOperationCompleted Is Nothing) Then
                Me.postOperationCompleted = AddressOf Me.OnpostOperationCompleted
            End If
            ' Returns at once; the response is delivered later through OnpostOperationCompleted,
            ' and the userState passed here comes back unchanged in the event arguments and is
            ' also the key CancelAsync matches on.
            Me.InvokeAsync("post", New Object() {identificationKey, message}, Me.postOperationCompleted, userState)
        End Sub
        
        Private Sub OnpostOperationCompleted(ByVal arg As Object)
            ' postCompletedEvent is the hidden backing field VB creates for the postCompleted
            ' event; when no handler is attached the arguments are never built and the response is
            ' dropped.
            If (Not (Me.postCompletedEvent) Is Nothing) Then
                ' The protocol always passes an InvokeCompletedEventArgs to this callback,
                ' carrying the raw results array together with the error, cancellation flag and
                ' user state.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results array is handed over as it is; unpacking by position happens only
                ' when a handler reads the event arguments' properties.
                RaiseEvent postCompleted(Me, New postCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IExternalTrade/get", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function [get](<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal identificationKey As String, ByVal from As Date, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal fromSpecified As Boolean, ByVal [to] As Date, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal toSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByRef message As getMessage) As <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true), System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals")> result()
            ' fromSpecified and toSpecified are marked XmlIgnore, so they are never sent as
            ' elements themselves; the serializer treats them as the Specified flags of from and
            ' to, and a False value leaves that date out of the request.
            Dim results() As Object = Me.Invoke("get", New Object() {identificationKey, from, fromSpecified, [to], toSpecified, message})
            ' Invoke returns ByRef arguments after the return value, so index 1 is the message as
            ' the service sent it back, and it replaces the caller's variable.
            message = CType(results(1),getMessage)
            ' Index 0 is the result array; it is read after message is written back, but both come
            ' from the same response, so the order does not change either value.
            Return CType(results(0),result())
        End Function
        
        '''<remarks/>
        Public Overloads Sub getAsync(ByVal identificationKey As String, ByVal from As Date, ByVal fromSpecified As Boolean, ByVal [to] As Date, ByVal toSpecified As Boolean, ByVal message As getMessage)
            ' Forwards with a Nothing user state; see the seven-argument overload for how
            ' completion is delivered.
            Me.getAsync(identificationKey, from, fromSpecified, [to], toSpecified, message, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getAsync(ByVal identificationKey As String, ByVal from As Date, ByVal fromSpecified As Boolean, ByVal [to] As Date, ByVal toSpecified As Boolean, ByVal message As getMessage, ByVal userState As Object)
            ' Same lazy binding as postAsync, but with its own delegate, so get and post
            ' completions never reach each other's handlers.
            If (Me.getOperationCompleted Is Nothing) Then
                Me.getOperationCompleted = AddressOf Me.OngetOperationCompleted
            End If
            ' Unlike the synchronous get, message is passed ByVal here: the caller's variable is
            ' not updated, and the returned message is available only through the results array
            ' that the completion event carries.
            Me.InvokeAsync("get", New Object() {identificationKey, from, fromSpecified, [to], toSpecified, message}, Me.getOperationCompleted, userState)
        End Sub
        
        Private Sub OngetOperationCompleted(ByVal arg As Object)
            ' Raises getCompleted only when at least one handler is attached; otherwise the
            ' completed call's results are discarded.
            If (Not (Me.getCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results array, which for get holds the result array followed by the returned
                ' message, is handed to the event arguments unchanged.
                RaiseEvent getCompleted(Me, New getCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending asynchronous calls started with a matching userState; their
            ' completion events then report Cancelled, and reading their results throws.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL counts as local: true only for host localhost, compared
        ''' case-insensitively, on a port of 1024 or above. This test drives the credential choices
        ''' made in the constructor and in the Url setter.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' Returning False before building a Uri keeps an unset URL from throwing, which
                ' matters when the constructor first assigns Url while the base value is still
                ' Nothing.
                Return false
            End If
            ' The Uri constructor needs an absolute URL; a relative or malformed string makes it
            ' throw, and the exception escapes through the Url setter or the constructor.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Port 80 on localhost gives False because 80 is below 1024, and port 8080 gives True;
            ' a loopback address written as an IP number instead of the word localhost also gives
            ' False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_2_0")>  _
    Partial Public Class postMessage
        
        ''' <summary>
        ''' postMessage wraps one array of level objects, which is the only payload of the post
        ''' operation apart from the identification key.
        ''' </summary>
        Private dataField() As level
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_2_0."& _ 
            "domains.postContract")>  _
        Public Property data() As level()
            Get
                ' Returns the stored array by reference; every level in it, and every child level
                ' below, is serialized when post or postAsync runs.
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_2_0.domain"& _ 
        "s.postContract")>  _
    Partial Public Class level
        
        ''' <summary>
        ''' level describes one node of a tree: strings for contact and identity details, optional
        ''' credit, expiration date and reload limit values, an array of resources, an attached
        ''' account, and child levels of the same type.
        ''' </summary>
        Private addressField As String
        
        ''' <summary>
        ''' Because childsLevel holds further level objects, the serializer walks the tree
        ''' recursively, and the XML nests as deep as the caller builds it.
        ''' </summary>
        Private childsLevelField() As level
        
        ''' <summary>
        ''' credit is a decimal whose presence is governed by creditSpecified; a credit of 0 is sent
        ''' only if that flag is True.
        ''' </summary>
        Private creditField As Decimal
        
        Private creditFieldSpecified As Boolean
        
        ''' <summary>
        ''' expirationDate defaults to DateTime.MinValue; leave expirationDateSpecified False to
        ''' send no date rather than that minimum value.
        ''' </summary>
        Private expirationDateField As Date
        
        Private expirationDateFieldSpecified As Boolean
        
        Private geolocationField As String
        
        Private internalCode1Field As String
        
        Private internalCode2Field As String
        
        Private mailField As String
        
        Private nameField As String
        
        Private phoneField As String
        
        ''' <summary>
        ''' reloadMax follows the same pattern: the value and its flag are independent, and nothing
        ''' checks it against credit.
        ''' </summary>
        Private reloadMaxField As Decimal
        
        Private reloadMaxFieldSpecified As Boolean
        
        ''' <summary>
        ''' Each entry may be a resource or, through the XmlInclude on resource, a stageDetail
        ''' object written with an xsi:type marker.
        ''' </summary>
        Private resourcesField() As resource
        
        Private segmentField As String
        
        Private tvaNumberField As String
        
        Private typeField As String
        
        ''' <summary>
        ''' A single account reference per level; Nothing is serialized as a nil element.
        ''' </summary>
        Private userAccountField As account
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property address() As String
            Get
                Return Me.addressField
            End Get
            Set
                Me.addressField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Property childsLevel() As level()
            Get
                Return Me.childsLevelField
            End Get
            Set
                ' Assigning a new array replaces the whole subtree below this level.
                Me.childsLevelField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property credit() As Decimal
            Get
                Return Me.creditField
            End Get
            Set
                Me.creditField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property creditSpecified() As Boolean
            Get
                ' True on a deserialized level only when the credit element was present in the
                ' XML.
                Return Me.creditFieldSpecified
            End Get
            Set
                Me.creditFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property expirationDate() As Date
            Get
                Return Me.expirationDateField
            End Get
            Set
                Me.expirationDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property expirationDateSpecified() As Boolean
            Get
                Return Me.expirationDateFieldSpecified
            End Get
            Set
                Me.expirationDateFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property geolocation() As String
            Get
                Return Me.geolocationField
            End Get
            Set
                Me.geolocationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property internalCode1() As String
            Get
                Return Me.internalCode1Field
            End Get
            Set
                Me.internalCode1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property internalCode2() As String
            Get
                Return Me.internalCode2Field
            End Get
            Set
                Me.internalCode2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property mail() As String
            Get
                Return Me.mailField
            End Get
            Set
                Me.mailField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property phone() As String
            Get
                Return Me.phoneField
            End Get
            Set
                Me.phoneField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property reloadMax() As Decimal
            Get
                Return Me.reloadMaxField
            End Get
            Set
                Me.reloadMaxField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property reloadMaxSpecified() As Boolean
            Get
                Return Me.reloadMaxFieldSpecified
            End Get
            Set
                Me.reloadMaxFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Property resources() As resource()
            Get
                ' Returns the live array, so edits made through it change this level's next
                ' serialization.
                Return Me.resourcesField
            End Get
            Set
                Me.resourcesField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property segment() As String
            Get
                Return Me.segmentField
            End Get
            Set
                Me.segmentField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tvaNumber() As String
            Get
                Return Me.tvaNumberField
            End Get
            Set
                Me.tvaNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property userAccount() As account
            Get
                Return Me.userAccountField
            End Get
            Set
                ' The account is held by reference, so the same account object may be attached to
                ' several levels, and each of them serializes its own copy of it.
                Me.userAccountField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_2_0.domain"& _ 
        "s.postContract"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(stageDetail))>  _
    Partial Public Class resource
        
        ''' <summary>
        ''' The XmlInclude on resource lets the serializer handle stageDetail objects wherever a
        ''' resource is declared. Each resource carries an internal code and optional discount and
        ''' price decimals with their Specified flags.
        ''' </summary>
        Private discountField As Decimal
        
        Private discountFieldSpecified As Boolean
        
        Private internalCodeField As String
        
        Private priceField As Decimal
        
        Private priceFieldSpecified As Boolean
        
        '''<remarks/>
        Public Property discount() As Decimal
            Get
                ' discount is returned exactly as stored; nothing here subtracts it from price or
                ' checks it against price.
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property discountSpecified() As Boolean
            Get
                Return Me.discountFieldSpecified
            End Get
            Set
                ' Only when this is True is a discount element sent; on input the serializer sets
                ' it True when the element is present.
                Me.discountFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property internalCode() As String
            Get
                Return Me.internalCodeField
            End Get
            Set
                Me.internalCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property price() As Decimal
            Get
                Return Me.priceField
            End Get
            Set
                ' price and discount are separate values; no total is derived from them anywhere
                ' in this code.
                Me.priceField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property priceSpecified() As Boolean
            Get
                Return Me.priceFieldSpecified
            End Get
            Set
                Me.priceFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_2_0.domain"& _ 
        "s.getContract")>  _
    Partial Public Class stage
        
        ''' <summary>
        ''' stage pairs an account with a number string, optional amount and VAT amount held as
        ''' Double, an optional date, a last-stage Boolean and an array of stageDetail lines, each
        ''' optional value gated by its Specified flag.
        ''' </summary>
        Private accountField As account
        
        ''' <summary>
        ''' amount and vatAmount use Double, unlike the Decimal values in the other types here;
        ''' converting between the two types may round, so keep that in mind when mixing them.
        ''' </summary>
        Private amountField As Double
        
        Private amountFieldSpecified As Boolean
        
        Private dateField As Date
        
        Private dateFieldSpecified As Boolean
        
        Private detailField() As stageDetail
        
        Private isLastStageField As Boolean
        
        Private isLastStageFieldSpecified As Boolean
        
        Private numberField As String
        
        Private vatAmountField As Double
        
        Private vatAmountFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property account() As account
            Get
                Return Me.accountField
            End Get
            Set
                Me.accountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property amount() As Double
            Get
                ' An amount of 0 and a missing amount both read back as 0; amountSpecified tells
                ' which one the service sent.
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property amountSpecified() As Boolean
            Get
                Return Me.amountFieldSpecified
            End Get
            Set
                Me.amountFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property [date]() As Date
            Get
                ' The square brackets are needed because Date is a type keyword in VB; the XML
                ' element keeps the name date.
                Return Me.dateField
            End Get
            Set
                Me.dateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property dateSpecified() As Boolean
            Get
                Return Me.dateFieldSpecified
            End Get
            Set
                Me.dateFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Property detail() As stageDetail()
            Get
                ' Returns the stored array of stageDetail lines by reference; it is Nothing when
                ' the response carried a nil detail element.
                Return Me.detailField
            End Get
            Set
                Me.detailField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property isLastStage() As Boolean
            Get
                ' A missing isLastStage element reads as False here, so check isLastStageSpecified
                ' before treating False as a real answer.
                Return Me.isLastStageField
            End Get
            Set
                Me.isLastStageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property isLastStageSpecified() As Boolean
            Get
                Return Me.isLastStageFieldSpecified
            End Get
            Set
                Me.isLastStageFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property number() As String
            Get
                ' number is a string, so no numeric ordering or parsing is applied to it.
                Return Me.numberField
            End Get
            Set
                Me.numberField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property vatAmount() As Double
            Get
                Return Me.vatAmountField
            End Get
            Set
                Me.vatAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property vatAmountSpecified() As Boolean
            Get
                Return Me.vatAmountFieldSpecified
            End Get
            Set
                Me.vatAmountFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_2_0.domain"& _ 
        "s.postContract")>  _
    Partial Public Class account
        
        ''' <summary>
        ''' account holds a person's identity and login strings, optional credit, input and output
        ''' dates gated by their Specified flags, and an array of transaction logs, and it is
        ''' serialized with the same element namespace as level.
        ''' </summary>
        Private addressField As String
        
        Private categoryCodeField As String
        
        ''' <summary>
        ''' credit here is separate from level.credit; nothing in this code keeps the two in step.
        ''' </summary>
        Private creditField As Decimal
        
        Private creditFieldSpecified As Boolean
        
        Private defaultIsoCodeLanguageField As String
        
        Private firstNameField As String
        
        ''' <summary>
        ''' inputDate and outputDate each default to DateTime.MinValue, and nothing checks that
        ''' outputDate comes after inputDate.
        ''' </summary>
        Private inputDateField As Date
        
        Private inputDateFieldSpecified As Boolean
        
        Private internalCodeField As String
        
        Private loginField As String
        
        Private mailField As String
        
        Private nameField As String
        
        Private outputDateField As Date
        
        Private outputDateFieldSpecified As Boolean
        
        ''' <summary>
        ''' password, passwordHashMethod and passwordInit are plain strings with no processing in
        ''' this class; whatever is assigned is serialized as text.
        ''' </summary>
        Private passwordField As String
        
        Private passwordHashMethodField As String
        
        Private passwordInitField As String
        
        Private transactionLogsField() As TransactionLog
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property address() As String
            Get
                Return Me.addressField
            End Get
            Set
                Me.addressField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property categoryCode() As String
            Get
                Return Me.categoryCodeField
            End Get
            Set
                Me.categoryCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property credit() As Decimal
            Get
                Return Me.creditField
            End Get
            Set
                Me.creditField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property creditSpecified() As Boolean
            Get
                ' Set this True alongside credit, or the credit value is left out of the request.
                Return Me.creditFieldSpecified
            End Get
            Set
                Me.creditFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property defaultIsoCodeLanguage() As String
            Get
                Return Me.defaultIsoCodeLanguageField
            End Get
            Set
                Me.defaultIsoCodeLanguageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property firstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property inputDate() As Date
            Get
                Return Me.inputDateField
            End Get
            Set
                Me.inputDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property inputDateSpecified() As Boolean
            Get
                Return Me.inputDateFieldSpecified
            End Get
            Set
                ' On a received account this tells whether inputDate is a real value or just the
                ' default minimum.
                Me.inputDateFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property internalCode() As String
            Get
                Return Me.internalCodeField
            End Get
            Set
                Me.internalCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property login() As String
            Get
                Return Me.loginField
            End Get
            Set
                Me.loginField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property mail() As String
            Get
                Return Me.mailField
            End Get
            Set
                Me.mailField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property outputDate() As Date
            Get
                Return Me.outputDateField
            End Get
            Set
                Me.outputDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property outputDateSpecified() As Boolean
            Get
                Return Me.outputDateFieldSpecified
            End Get
            Set
                Me.outputDateFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property passwordHashMethod() As String
            Get
                Return Me.passwordHashMethodField
            End Get
            Set
                Me.passwordHashMethodField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property passwordInit() As String
            Get
                Return Me.passwordInitField
            End Get
            Set
                Me.passwordInitField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Property transactionLogs() As TransactionLog()
            Get
                ' Returns the stored array by reference; with IsNullable set, Nothing goes out as
                ' a nil transactionLogs element rather than an empty list.
                Return Me.transactionLogsField
            End Get
            Set
                Me.transactionLogsField = value
            End Set
        End Property
    End Class
End Namespace

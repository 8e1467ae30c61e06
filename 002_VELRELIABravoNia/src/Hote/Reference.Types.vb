Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Hote
    
    ''' <summary>
    ''' Types of the V_2_0 ExternalTrade contract that the proxy and its handlers use. Like the
    ''' handlers, they belong to this namespace only and are distinct from the Reserv (V_1_0) ones.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals")>  _
    Partial Public Class result
        
        ''' <summary>
        ''' Text of the reply; IsNullable on the property makes the serializer write a nil element
        ''' for Nothing instead of leaving the element out.
        ''' </summary>
        Private messageField As String
        
        ''' <summary>
        ''' Integer is a value type, so a reply without a status element still leaves 0 here; only
        ''' statusFieldSpecified tells a missing status from a real 0.
        ''' </summary>
        Private statusField As Integer
        
        ''' <summary>
        ''' Backs statusSpecified, which XmlSerializer pairs with status by name: it writes status
        ''' only when this is True, and sets it to True when it reads a status element.
        ''' </summary>
        Private statusFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                ' Nothing is kept as is and goes out as a nil element, so a caller that wants an
                ' empty message must pass an empty string.
                Me.messageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property status() As Integer
            Get
                Return Me.statusField
            End Get
            Set
                ' Assigning status leaves statusSpecified as it was; a caller building a result
                ' must also set statusSpecified to True or the value is not written.
                Me.statusField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property statusSpecified() As Boolean
            Get
                ' After deserialization, False means the reply carried no status and status holds
                ' 0 by default, so read status only when this is True.
                Return Me.statusFieldSpecified
            End Get
            Set
                Me.statusFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_2_0")>  _
    Partial Public Class getMessage
        
        ''' <summary>
        ''' The transactions read by get. Items use the getContract namespace of transaction.
        ''' </summary>
        Private dataField() As transaction
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_2_0."& _ 
            "domains.getContract")>  _
        Public Property data() As transaction()
            Get
                ' Returns the stored array itself, so changes made through it change this message;
                ' Nothing when the reply held a nil or absent data element.
                Return Me.dataField
            End Get
            Set
                ' With IsNullable on XmlArray, Nothing is written as a nil data element while an
                ' empty array gives an empty one.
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
        "s.getContract")>  _
    Partial Public Class transaction
        
        ''' <summary>
        ''' A booking, or its cancellation (undo); each stage lists its detail lines.
        ''' </summary>
        Private bookingField As stage
        
        ''' <summary>
        ''' Either stage may be Nothing, and each is then written as a nil element, so a reader has
        ''' to test each one before walking its detail lines.
        ''' </summary>
        Private undoField As stage
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property booking() As stage
            Get
                Return Me.bookingField
            End Get
            Set
                Me.bookingField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property undo() As stage
            Get
                Return Me.undoField
            End Get
            Set
                Me.undoField = value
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
    Partial Public Class stageDetail
        Inherits resource
        
        ''' <summary>
        ''' One booked line: internalCode (from resource) is the usage, extraInformation the meal
        ''' date and recipient the diner's level.
        ''' </summary>
        Private extraInformationField As String
        
        ''' <summary>
        ''' Filled from the recipient element; like extraInformation, it is written as a nil element
        ''' when Nothing.
        ''' </summary>
        Private recipientField As level
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property extraInformation() As String
            Get
                Return Me.extraInformationField
            End Get
            Set
                Me.extraInformationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property recipient() As level
            Get
                Return Me.recipientField
            End Get
            Set
                Me.recipientField = value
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
    Partial Public Class TransactionLog
        
        ''' <summary>
        ''' One line of an account's history, sent in account.transactionLogs. Amount and
        ''' TransactionDate are written only when their Specified flag is True.
        ''' </summary>
        Private amountField As Decimal
        
        ''' <summary>
        ''' Decimal cannot be Nothing, so this flag decides whether Amount is sent: while it is
        ''' False, the serializer leaves Amount out even when it holds a non-zero value.
        ''' </summary>
        Private amountFieldSpecified As Boolean
        
        ''' <summary>
        ''' BillNumber and Comment are strings, so they need no Specified flag; Nothing becomes a
        ''' nil element.
        ''' </summary>
        Private billNumberField As String
        
        Private commentField As String
        
        ''' <summary>
        ''' Date is a value type: left unset it holds Date.MinValue, which is written only when
        ''' TransactionDateSpecified is True.
        ''' </summary>
        Private transactionDateField As Date
        
        Private transactionDateFieldSpecified As Boolean
        
        '''<remarks/>
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set
                ' Setting Amount does not touch AmountSpecified; set both, for example Amount =
                ' 12.50 with AmountSpecified = True, for the amount to be written.
                Me.amountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AmountSpecified() As Boolean
            Get
                Return Me.amountFieldSpecified
            End Get
            Set
                Me.amountFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property BillNumber() As String
            Get
                Return Me.billNumberField
            End Get
            Set
                Me.billNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Comment() As String
            Get
                Return Me.commentField
            End Get
            Set
                Me.commentField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property TransactionDate() As Date
            Get
                Return Me.transactionDateField
            End Get
            Set
                ' As with Amount, assigning a date leaves TransactionDateSpecified False until the
                ' caller sets it.
                Me.transactionDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TransactionDateSpecified() As Boolean
            Get
                ' XmlSerializer reads and writes this flag through the Specified name pattern, not
                ' through the XML, as XmlIgnore marks it.
                Return Me.transactionDateFieldSpecified
            End Get
            Set
                Me.transactionDateFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Diner type of the regional service, with the numbers of Hote_Elecom.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_2_0.domain"& _ 
        "s.postContract")>  _
    Public Enum elecom
        
        '''<remarks/>
        Commensal = 1
        
        '''<remarks/>
        Stagiaire = 2
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class postCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Values handed back by the async invoke, in the order the operation returns them; for
        ''' post, only index 0, the result array, is read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code of this assembly builds these args; exception, cancellation and
        ''' user state go to AsyncCompletedEventArgs, which reports them.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is stored as given and read only when Result is asked for.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As result()
            Get
                ' Throws before any result is read: a TargetInvocationException wrapping Error
                ' when the call failed, or an InvalidOperationException when it was cancelled.
                Me.RaiseExceptionIfNecessary
                ' With Option Strict Off the CType is checked at run time; a Nothing entry gives
                ' Nothing rather than an error.
                Return CType(Me.results(0),result())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Index 0 holds the return value and index 1 the reply's message, the order in which
        ''' SoapHttpClientProtocol returns a return value followed by ByRef parameters.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As result()
            Get
                ' Same check as in postCompletedEventArgs: a failed or cancelled call throws here
                ' instead of returning Nothing.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),result())
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property message() As getMessage
            Get
                Me.RaiseExceptionIfNecessary
                ' The reply's getMessage; an async call has no ByRef parameter to fill, so this
                ' property is the only way to reach it.
                Return CType(Me.results(1),getMessage)
            End Get
        End Property
    End Class
End Namespace

' Describes the XML data exchanged with a web service and the event types that deliver the
' outcomes of its asynchronous get and post operations. A getMessage wraps an array of transaction
' records, each with six stage slots, and a result pairs a message text with an optional integer
' status. When a call completes, its raw outcomes are wrapped in postCompletedEventArgs or
' getCompletedEventArgs. Their properties first rethrow any recorded error or cancellation, then
' cast the stored values, and handlers matching the two delegates receive those args.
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
    ''' This class sets no ordering or consistency rule among its six stage slots, so any
    ''' combination of them may be set or left Nothing.
    ''' </summary>
    <System.Serializable(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_1_0.domains.ge"& _ 
        "tContract"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class transaction
        Inherits System.Object
        
        Private bookingField As stage
        
        Private invoiceField As stage
        
        Private orderField As stage
        
        Private paymentField As stage
        
        Private receiptField As stage
        
        Private undoField As stage
        
        ''' <summary>
        ''' With IsNullable true, a Nothing value is written as an element marked xsi:nil instead of
        ''' being left out. The five sibling properties below follow the same rule.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property booking() As stage
            Get
                Return Me.bookingField
            End Get
            Set
                Me.bookingField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property invoice() As stage
            Get
                Return Me.invoiceField
            End Get
            Set
                Me.invoiceField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property order() As stage
            Get
                Return Me.orderField
            End Get
            Set
                Me.orderField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property payment() As stage
            Get
                Return Me.paymentField
            End Get
            Set
                Me.paymentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property receipt() As stage
            Get
                Return Me.receiptField
            End Get
            Set
                Me.receiptField = value
            End Set
        End Property
        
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
    
    ''' <summary>
    ''' Container for the get payload, reached through getCompletedEventArgs.message, and it holds
    ''' only the transaction array.
    ''' </summary>
    <System.Serializable(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_1_0")>  _
    Public Class getMessage
        Inherits System.Object
        
        Private dataField() As transaction
        
        ''' <summary>
        ''' A Nothing array becomes a nil wrapper element, and an empty array becomes an empty
        ''' wrapper. Each transaction item is qualified by the separate item namespace, so the
        ''' wrapper and its items sit in different XML namespaces.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute(Namespace:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_1_0.do"& _ 
            "mains.getContract")>  _
        Public Property data() As transaction()
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
            End Set
        End Property
    End Class
    
    <System.Serializable(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class result
        Inherits System.Object
        
        Private messageField As String
        
        Private statusField As Integer
        
        ''' <summary>
        ''' Records whether status was really present, since a default of 0 could not otherwise be
        ''' told apart from a missing value.
        ''' </summary>
        Private statusFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' An Integer cannot be Nothing, so this property has no IsNullable. Setting status alone
        ''' does not set statusSpecified, and while that flag is False the element is not written.
        ''' </summary>
        Public Property status() As Integer
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlSerializer finds this companion flag by its name. When it is False, status is skipped
        ''' on write, and on read it becomes True only if the element appeared. XmlIgnore keeps the
        ''' flag itself out of the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property statusSpecified() As Boolean
            Get
                Return Me.statusFieldSpecified
            End Get
            Set
                Me.statusFieldSpecified = value
            End Set
        End Property
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class postCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to this assembly. The base class keeps the error, the
        ''' cancellation flag and the caller state, while the raw outcome array is stored as passed.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As result()
            Get
                ' Throws InvalidOperationException if the call was cancelled, or a
                ' TargetInvocationException wrapping the recorded error, before any slot is read.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 must hold an array of result. Any other type there throws
                ' InvalidCastException, and an empty outcome array throws
                ' IndexOutOfRangeException.
                Return CType(Me.results(0),result())
            End Get
        End Property
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Slot 0 holds the result array and slot 1 holds the getMessage payload, matching the two
        ''' properties below.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As result()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),result())
            End Get
        End Property
        
        Public ReadOnly Property message() As getMessage
            Get
                Me.RaiseExceptionIfNecessary
                ' Slot 1 is read here, so the outcome array needs at least two entries. Because
                ' the error check runs first, a failed call throws here even if Result was never
                ' read.
                Return CType(Me.results(1),getMessage)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub getCompletedEventHandler(ByVal sender As Object, ByVal e As getCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub postCompletedEventHandler(ByVal sender As Object, ByVal e As postCompletedEventArgs)
    
End Namespace

Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Serialization

Namespace Reserv
    
    ''' <summary>
    ''' One step of a V_1_0 transaction (booking, undo ...): its date and its detail lines. It has
    ''' the shape of Hote.stage, in the V_1_0 getContract namespace.
    ''' </summary>
    <System.Serializable(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_1_0.domains.ge"& _ 
        "tContract"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class stage
        Inherits System.Object
        
        ''' <summary>
        ''' Written to the XML only when dateFieldSpecified is True; assigning a date does not set
        ''' that flag.
        ''' </summary>
        Private dateField As Date
        
        ''' <summary>
        ''' False means the reply had no date, and date holds Date.MinValue.
        ''' </summary>
        Private dateFieldSpecified As Boolean
        
        ''' <summary>
        ''' Detail lines of the stage; Nothing when the reply held a nil or no detail element, so
        ''' callers test it before iterating.
        ''' </summary>
        Private detailField() As stageDetail
        
        ''' <summary>
        ''' Brackets let the property keep the name date, a Visual Basic keyword; the XML element is
        ''' named date too.
        ''' </summary>
        Public Property [date]() As Date
            Get
                Return Me.dateField
            End Get
            Set
                ' A caller that sets a date for sending must also set dateSpecified to True.
                Me.dateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the flag out of the XML; XmlSerializer links it to date by the Specified
        ''' name suffix.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property dateSpecified() As Boolean
            Get
                Return Me.dateFieldSpecified
            End Get
            Set
                Me.dateFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' IsNullable makes Nothing a nil detail element, while an empty array gives an empty
        ''' element, so a reader can get either.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Property detail() As stageDetail()
            Get
                ' Returns the stored array, not a copy.
                Return Me.detailField
            End Get
            Set
                Me.detailField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One booked line: internalCode is the usage, extraInformation the meal date and recipient
    ''' the diner's level.
    ''' </summary>
    <System.Serializable(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_1_0.domains.ge"& _ 
        "tContract"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class stageDetail
        Inherits System.Object
        
        Private extraInformationField As String
        
        ''' <summary>
        ''' Declared here directly, since this class inherits from Object alone.
        ''' </summary>
        Private internalCodeField As String
        
        ''' <summary>
        ''' The level read from the recipient element; Nothing when it was nil or absent.
        ''' </summary>
        Private recipientField As level
        
        ''' <summary>
        ''' Each string and object property here is nullable, so Nothing is sent as a nil element
        ''' rather than dropped.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property extraInformation() As String
            Get
                Return Me.extraInformationField
            End Get
            Set
                Me.extraInformationField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property internalCode() As String
            Get
                Return Me.internalCodeField
            End Get
            Set
                Me.internalCodeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property recipient() As level
            Get
                Return Me.recipientField
            End Get
            Set
                ' Stores the level object itself, so this line shares it with whoever assigned it.
                Me.recipientField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The diner a line is for, known by the internal code the accounts were sent with.
    ''' </summary>
    <System.Serializable(),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals.V_1_0.domains.po"& _ 
        "stContract"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class level
        Inherits System.Object
        
        ''' <summary>
        ''' Serialized as an element named internalCode1, since the XmlElement attribute gives no
        ''' other name.
        ''' </summary>
        Private internalCode1Field As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property internalCode1() As String
            Get
                Return Me.internalCode1Field
            End Get
            Set
                Me.internalCode1Field = value
            End Set
        End Property
    End Class
End Namespace

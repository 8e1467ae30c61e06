' Declares the handler signatures for completion events of asynchronous GetSales and SendSales
' calls, so a subscriber receives the sending object and an args object carrying that call's
' outcome.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Conso
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub GetSalesCompletedEventHandler(ByVal sender As Object, ByVal e As GetSalesCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SendSalesCompletedEventHandler(ByVal sender As Object, ByVal e As SendSalesCompletedEventArgs)
    
End Namespace

Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace BroadworksReg
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetDetailsXmlCompletedEventHandler(ByVal sender As Object, ByVal e As GetDetailsXmlCompletedEventArgs)
    
End Namespace

' Marks a web method so its SOAP messages pass through SPFSoapExtension, which the framework
' creates from ExtensionType; Priority is always 1, and assignments to it are ignored.
Option Strict On
Imports System.Web.Services.Protocols
<AttributeUsage(System.AttributeTargets.Method)> _
                Public Class SPFSoapExtensionattribute
    Inherits SoapExtensionAttribute

    Public Overrides ReadOnly Property ExtensionType() As Type
        Get
            Return GetType(SPFSoapExtension)
        End Get
    End Property
    Public Overrides Property Priority() As Integer
        Get
            Return 1
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property
End Class

' Attribute that attaches an XPath string to a configuration class, a list item type or a
' property. ConfigurationBase reads it to decide where each value lives in the XML file. The two
' shared HasConfigurationAttribute overloads look the attribute up, inherited ones included, and
' hand back its path through a ByRef argument.
Imports System.Reflection
Namespace System.Configuration
Public Class ConfigurationAttribute
    Inherits Attribute

    Private mstrConfigAttribute As String = ""


#Region " Constructor "

    Public Sub New(ByVal pstrConfigAttribute As String)

        mstrConfigAttribute = pstrConfigAttribute

    End Sub

#End Region

#Region " Properties "

    Public Overridable ReadOnly Property ConfigAttribute() As String
        Get
            Return mstrConfigAttribute
        End Get
    End Property


    ''' <summary>
    ''' Lets a derived attribute replace the path that ConfigAttribute returns after construction.
    ''' </summary>
    Protected Property ConfigAttributeValue() As String
        Get
            Return mstrConfigAttribute
        End Get
        Set(ByVal value As String)
            mstrConfigAttribute = value
        End Set
    End Property

#End Region

#Region " Shared Methods "

    Public Shared Function HasConfigurationAttribute(ByVal pobjProperty As PropertyInfo, ByRef rstrXPath As String) As Boolean
        ' See if the property has custom attributes.
        Dim objObject() As Object = Attribute.GetCustomAttributes(pobjProperty, GetType(ConfigurationAttribute), True)
        ' Exactly one match is required. With none, or more than one, the path comes back as ""
        ' and the result is False, and ConfigurationBase then falls back to its default names.
        If objObject.Length = 1 Then
            rstrXPath = CType(objObject(0), ConfigurationAttribute).ConfigAttribute
            Return True
        Else
            rstrXPath = ""
            Return False
        End If
    End Function

    Public Shared Function HasConfigurationAttribute(ByVal pobjClass As Type, ByRef rstrXPath As String) As Boolean
        ' See if the class has custom attributes.
        Dim objObject() As Object = pobjClass.GetCustomAttributes(GetType(ConfigurationAttribute), True)
        If objObject.Length = 1 Then
            rstrXPath = CType(objObject(0), ConfigurationAttribute).ConfigAttribute
            Return True
        Else
            rstrXPath = ""
            Return False
        End If
    End Function

#End Region

End Class
End Namespace

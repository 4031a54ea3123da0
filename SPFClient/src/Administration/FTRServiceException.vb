' Defines FTRServiceException as a plain data contract holding a message and an inner-exception
' description, both as strings. It inherits Object, not System.Exception, so it cannot be thrown
' or caught itself and travels only as data. Setters raise PropertyChanged as in the other
' contracts.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.Serialization
Namespace Administration
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/SPF.Common.FTR.Contracts.Types", Name:="FTRServ" & _
    "iceException"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CLSCompliantAttribute(True)> _
Public Class FTRServiceException
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

    <NonSerialized()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    ''' <summary>
    ''' Held as text, not as an Exception object, so whatever the service puts here arrives as a
    ''' string with no stack or type information.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private InnerExceptionField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private MessageField As String

    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(value As System.Runtime.Serialization.ExtensionDataObject)
            Me.extensionDataField = Value
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property InnerException() As String
        Get
            Return Me.InnerExceptionField
        End Get
        Set(value As String)
            ' The event is raised only when a different string instance is assigned, and the field
            ' is set first, so handlers see the new text.
            If (Object.ReferenceEquals(Me.InnerExceptionField, Value) <> True) Then
                Me.InnerExceptionField = Value
                Me.RaisePropertyChanged("InnerException")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Message() As String
        Get
            Return Me.MessageField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.MessageField, Value) <> True) Then
                Me.MessageField = Value
                Me.RaisePropertyChanged("Message")
            End If
        End Set
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace

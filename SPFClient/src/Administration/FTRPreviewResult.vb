' Defines FTRPreviewResult, the element type of the array the preview call in SPFFTRServiceClient
' returns, carrying a 64-bit count and two strings. Like FTROptions, it is both a data contract
' and Serializable, and each setter raises PropertyChanged only when its value changes.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports SPF.Client.Administration
Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace Administration
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/SPF.Common.FTR.Contracts.Types", Name:="FTRPreviewResult"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CLSCompliantAttribute(True)> _
Public Class FTRPreviewResult
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

    <NonSerialized()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    ''' <summary>
    ''' Defaults to 0, which is also what a reply that omits the Count element produces.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private CountField As Long

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private MatchedResultField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private ClassDefField As String

    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(value As System.Runtime.Serialization.ExtensionDataObject)
            Me.extensionDataField = Value
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Count() As Long
        Get
            Return Me.CountField
        End Get
        Set(value As Long)
            ' Long.Equals compares values, so setting Count from 5 to 5 raises no event while 5 to
            ' 6 does. This differs from the string setters, which compare references.
            If (Me.CountField.Equals(Value) <> True) Then
                Me.CountField = Value
                Me.RaisePropertyChanged("Count")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property MatchedResult() As String
        Get
            Return Me.MatchedResultField
        End Get
        Set(value As String)
            ' The reference comparison means an equal string in a new instance still counts as a
            ' change and notifies listeners.
            If (Object.ReferenceEquals(Me.MatchedResultField, Value) <> True) Then
                Me.MatchedResultField = Value
                Me.RaisePropertyChanged("MatchedResult")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property ClassDef() As String
        Get
            Return Me.ClassDefField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.ClassDefField, Value) <> True) Then
                Me.ClassDefField = Value
                Me.RaisePropertyChanged("ClassDef")
            End If
        End Set
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace

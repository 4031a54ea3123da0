' Defines the FTROptions contract, a set of nine string settings that travels inside
' FTRSearchRequest. Each setter stores the new value and raises PropertyChanged, so bound UI or
' other listeners see the change. The class is marked both as a data contract and as Serializable,
' so it can also go through the runtime's classic formatters, and the field attributes below
' govern that path.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.Serialization
Namespace Administration
''' <summary>
''' DataContract decides the wire shape for the service, and its name and namespace must match the
''' service's. Serializable separately allows field-based serialization of the same type.
''' CLSCompliant(True) asserts that the public surface can be used from other .NET languages.
''' </summary>
<System.SerializableAttribute(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/SPF.Common.FTR.Contracts.Types", Name:="FTROptions"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.CLSCompliantAttribute(True)> _
Public Class FTROptions
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Excluded from field-based serialization, so that path neither writes nor restores the
    ''' extension data. Only data contract serialization round-trips unknown members.
    ''' </summary>
    <NonSerialized()> _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    ''' <summary>
    ''' OptionalField lets field-based deserialization accept older payloads that lack this field,
    ''' which then stays Nothing. The same attribute is on every field below.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FTRANDTokenField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FTRCharCodeField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FTRCollectionNameField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FTRIndexingTypeField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FTRMainServerField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FTRMainServerVirtualDirectoryField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FTRNOTTokenField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FTRORTokenField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()> _
    Private FTRSSDriverNameField As String

    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(value As System.Runtime.Serialization.ExtensionDataObject)
            Me.extensionDataField = Value
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FTRANDToken() As String
        Get
            Return Me.FTRANDTokenField
        End Get
        Set(value As String)
            ' The comparison is by reference, not by text, so assigning an equal string held in a
            ' different instance still stores it and raises the event. Assigning the same
            ' instance, or Nothing when the field is already Nothing, does neither. The field is
            ' updated before the event, so handlers read the new value. Every setter below follows
            ' this pattern.
            If (Object.ReferenceEquals(Me.FTRANDTokenField, Value) <> True) Then
                Me.FTRANDTokenField = Value
                Me.RaisePropertyChanged("FTRANDToken")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FTRCharCode() As String
        Get
            Return Me.FTRCharCodeField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.FTRCharCodeField, Value) <> True) Then
                Me.FTRCharCodeField = Value
                Me.RaisePropertyChanged("FTRCharCode")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FTRCollectionName() As String
        Get
            Return Me.FTRCollectionNameField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.FTRCollectionNameField, Value) <> True) Then
                Me.FTRCollectionNameField = Value
                Me.RaisePropertyChanged("FTRCollectionName")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FTRIndexingType() As String
        Get
            Return Me.FTRIndexingTypeField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.FTRIndexingTypeField, Value) <> True) Then
                Me.FTRIndexingTypeField = Value
                Me.RaisePropertyChanged("FTRIndexingType")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FTRMainServer() As String
        Get
            Return Me.FTRMainServerField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.FTRMainServerField, Value) <> True) Then
                Me.FTRMainServerField = Value
                Me.RaisePropertyChanged("FTRMainServer")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FTRMainServerVirtualDirectory() As String
        Get
            Return Me.FTRMainServerVirtualDirectoryField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.FTRMainServerVirtualDirectoryField, Value) <> True) Then
                Me.FTRMainServerVirtualDirectoryField = Value
                Me.RaisePropertyChanged("FTRMainServerVirtualDirectory")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FTRNOTToken() As String
        Get
            Return Me.FTRNOTTokenField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.FTRNOTTokenField, Value) <> True) Then
                Me.FTRNOTTokenField = Value
                Me.RaisePropertyChanged("FTRNOTToken")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FTRORToken() As String
        Get
            Return Me.FTRORTokenField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.FTRORTokenField, Value) <> True) Then
                Me.FTRORTokenField = Value
                Me.RaisePropertyChanged("FTRORToken")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property FTRSSDriverName() As String
        Get
            Return Me.FTRSSDriverNameField
        End Get
        Set(value As String)
            If (Object.ReferenceEquals(Me.FTRSSDriverNameField, Value) <> True) Then
                Me.FTRSSDriverNameField = Value
                Me.RaisePropertyChanged("FTRSSDriverName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raised by every setter through RaisePropertyChanged, and by nothing else in this class.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected so derived classes can raise the event for their own members. Passing no name
    ''' sends Nothing, which by the INotifyPropertyChanged convention means all properties may have
    ''' changed. RaiseEvent does nothing when no handler is attached.
    ''' </summary>
    Protected Sub RaisePropertyChanged(Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace

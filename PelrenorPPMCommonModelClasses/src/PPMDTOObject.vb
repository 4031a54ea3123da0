' Extends the base data object with two relationship maps and typed shortcuts for the IObject Name
' and DomainUID properties, which read and write the inherited interface map rather than separate
' fields. The relationship maps are filled from outside, by the PPMDTORel constructor, and are
' keyed by each relationship's UID.
Imports System.Xml.Serialization
Imports Pelrenor.PPM.Common.Model.Interfaces
Imports System.Runtime.Serialization

<DataContractAttribute(IsReference:=True)>
Public Class PPMDTOObject
    Inherits PPMDTOBase
    Implements IPPMDTOObject


    <DataMemberAttribute()>
    Private mobjEnd1Rels As IDictionary(Of String, IPPMDTORel)

    <DataMemberAttribute()>
    Private mobjEnd2Rels As IDictionary(Of String, IPPMDTORel)


    Public Property Name As String
        Get
            Dim str As String = Nothing
            ' TryGetPropertyValue leaves str as Nothing when the property is absent, so the getter
            ' returns Nothing instead of throwing; a Nothing passed to the setter is stored but
            ' left out of XmlView.
            MyBase.TryGetPropertyValue("IObject", "Name", str)
            Return str
        End Get
        Set(value As String)
            MyBase.AddOrUpdateProperty("IObject", "Name", value)
        End Set
    End Property

    Public Property DomainUID As String
        Get
            Dim str As String = Nothing
            MyBase.TryGetPropertyValue("IObject", "DomainUID", str)
            Return str
        End Get
        Set(value As String)
            MyBase.AddOrUpdateProperty("IObject", "DomainUID", value)
        End Set
    End Property


    ''' <summary>
    ''' Relationships whose End1 is this object, keyed by relationship UID; created on first access
    ''' so callers can Add directly, and a repeated UID makes Add throw.
    ''' </summary>
    Public ReadOnly Property End1Relationships As IDictionary(Of String, IPPMDTORel) Implements IPPMDTOObject.End1Relationships
        Get
            If mobjEnd1Rels Is Nothing Then
                mobjEnd1Rels = New Dictionary(Of String, IPPMDTORel)
            End If

            Return mobjEnd1Rels
        End Get
    End Property

    ''' <summary>
    ''' Same as End1Relationships, for relationships whose End2 is this object.
    ''' </summary>
    Public ReadOnly Property End2Relationships As IDictionary(Of String, IPPMDTORel) Implements IPPMDTOObject.End2Relationships
        Get
            If mobjEnd2Rels Is Nothing Then
                mobjEnd2Rels = New Dictionary(Of String, IPPMDTORel)
            End If

            Return mobjEnd2Rels
        End Get
    End Property

    ''' <summary>
    ''' Constructor which requires the Object Type and UID
    ''' </summary>
    ''' <param name="pstrUID"></param>
    ''' <param name="pstrClassDefUID"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pstrUID As String, ByVal pstrClassDefUID As String)
        MyBase.New(pstrUID, pstrClassDefUID)
    End Sub

    ''' <summary>
    ''' Constructor which requires the Object Type, OBID and UID
    ''' </summary>
    ''' <param name="pstrOBID"></param>
    ''' <param name="pstrUID"></param>
    ''' <param name="pstrClassDefUID"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pstrOBID As String, ByVal pstrUID As String, ByVal pstrClassDefUID As String)
        MyBase.New(pstrOBID, pstrUID, pstrClassDefUID)
    End Sub

End Class

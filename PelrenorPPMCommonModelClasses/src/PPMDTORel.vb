' Models a relationship as a data object with class definition "Rel" linking two objects,
' recording their UIDs, their references and a relationship definition name. The five-argument
' constructor also registers the relationship in the End1 object's End1Relationships and the End2
' object's End2Relationships, so each end can reach it.
Imports Pelrenor.PPM.Common.Model.Interfaces
Imports System.Runtime.Serialization

<DataContractAttribute(IsReference:=True)>
Public Class PPMDTORel
    Inherits PPMDTOObject
    Implements IPPMDTORel


    Private _lstrRelExpectedOBID As String
    Private _lstrRelExpectedUID As String
    Private _lobjObjectA As PPMDTOObject
    Private _lstrExpectedRelDefUID As String
    Private _lobjObjectB As PPMDTOObject

    Public Sub New(ByVal pstrOBID As String, ByVal pstrUID As String, pobjEnd1Object As IPPMDTOObject, ByVal pstrRelDefUID As String, pobjEnd2Object As IPPMDTOObject)
        Me.New(pstrOBID, pstrUID)

        Me.UID1 = pobjEnd1Object.UID
        Me.End1 = pobjEnd1Object
        ' Registration is keyed by this relationship's UID; reusing that UID on the same end
        ' object makes Dictionary.Add throw an ArgumentException.
        pobjEnd1Object.End1Relationships.Add(MyBase.UID, Me)

        Me.UID2 = pobjEnd2Object.UID
        Me.End2 = pobjEnd2Object
        pobjEnd2Object.End2Relationships.Add(MyBase.UID, Me)

        Me.DefUID = pstrRelDefUID
    End Sub

    ''' <summary>
    ''' These relationship values are plain properties outside the interface map, so XmlView shows
    ''' them only where they were also added as IRel properties, as the XML reader does.
    ''' </summary>
    <DataMemberAttribute()>
    Public Property DefUID As String Implements IPPMDTORel.DefUID

    <DataMemberAttribute()>
    Public Property IsRequired As String

    <DataMemberAttribute()>
    Public Property OrderValue As String Implements IPPMDTORel.OrderValue

    <DataMemberAttribute()>
    Public Property UID1 As String Implements IPPMDTORel.UID1

    <DataMemberAttribute()>
    Public Property UID2 As String Implements IPPMDTORel.UID2

    <DataMemberAttribute()>
    Public Property End1 As IPPMDTOObject Implements IPPMDTORel.End1

    <DataMemberAttribute()>
    Public Property End2 As IPPMDTOObject Implements IPPMDTORel.End2

    ''' <summary>
    ''' Constructor which requires the Rel object's UID
    ''' </summary>
    ''' <param name="pstrUID"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pstrUID As String)
        MyBase.New(pstrUID, "Rel")
    End Sub

    ''' <summary>
    ''' Constructor which requires the Rel object's OBID and UID
    ''' </summary>
    ''' <param name="pstrOBID"></param>
    ''' <param name="pstrUID"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pstrOBID As String, ByVal pstrUID As String)
        MyBase.New(pstrOBID, pstrUID, "Rel")
    End Sub

End Class

Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

Namespace Schema.Interface

    ''' <summary>
    ''' IRel defines the Relationship between 2 end points
    ''' Both end points automatically get the IRel interface and Relationship Collections when a relationship is added to the system. 
    ''' The Relationship End points point to an IPropertyType on the Definition 
    ''' </summary>
    ''' <remarks>The IObject Name for this object is not sufficient to find the unique IRelDef</remarks>
    Public Class IRel
        Inherits InterfaceBase

        ''' <summary>
        ''' The end objects are resolved lazily from OBID1 and OBID2 on the first GetEnd call and
        ''' kept. Setting OBID1 or OBID2 does not reset them, and only ClearEnd1 and ClearEnd2 do.
        ''' </summary>
        Private mobjEnd1 As IObject
        Private mobjEnd2 As IObject

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("IRel", pobjParent)
        End Sub

        ''' <summary>
        ''' An object taken as a relationship gives its IRel interface; Nothing when it has none.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal pobjObject As IObject) As IRel
            If pobjObject Is Nothing Then Return Nothing
            Return CType(pobjObject.Interfaces.Item("IRel", False), IRel)
        End Operator

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

#Region " Properties "

        Public Property DefUID() As String
            Get
                Return GetPropertyStringOrBlank("DefUID")
            End Get
            Set(ByVal value As String)
                Properties("DefUID").SetValue(value)
            End Set
        End Property

#Region "END 1"

        Public Property OBID1() As String
            Get
                Return GetPropertyStringOrBlank("OBID1")
            End Get
            Set(ByVal Value As String)
                ' The value is stored before GetEnd1 runs, so an end that is not yet cached is
                ' resolved with the new OBID.
                Properties("OBID1").SetValue(Value)

                'ADDED Handle the back property, need to use relationships collection.add

                Dim rel1 As IRelDictionary = GetEnd1.GetEnd1Relationships()
                ' The Contains check keeps repeated assignments from registering this relationship
                ' twice in End1's collection.
                If rel1.Contains(Me) = False Then
                    rel1.Add(Me)
                End If
                rel1 = Nothing

            End Set
        End Property

        Public Property UID1() As String
            Get
                Return GetPropertyStringOrBlank("UID1")
            End Get
            Set(ByVal Value As String)
                Properties("UID1").SetValue(Value)
            End Set
        End Property

        Public Property DomainUID1() As String
            Get
                Return GetPropertyDisplayString("DomainUID1")
            End Get
            Set(ByVal Value As String)
                Properties("DomainUID1").SetValue(Value)
            End Set
        End Property

#End Region 'END 1

#Region "END 2"

        Public Property OBID2() As String
            Get
                Return GetPropertyStringOrBlank("OBID2")
            End Get
            Set(ByVal Value As String)
                ' The OBID is stored first so that an uncached End2 is resolved with the new value
                ' before this relationship is registered on it.
                Properties("OBID2").SetValue(Value)
                'ADDED Handle the back property

                Dim rel2 As IRelDictionary = GetEnd2.GetEnd2Relationships()
                If rel2.Contains(Me) = False Then
                    rel2.Add(Me)
                End If
                rel2 = Nothing

            End Set
        End Property

        Public Property UID2() As String
            Get
                Return GetPropertyStringOrBlank("UID2")
            End Get
            Set(ByVal Value As String)
                Properties("UID2").SetValue(Value)
            End Set
        End Property

        Public Property DomainUID2() As String
            Get
                Return GetPropertyStringOrBlank("DomainUID2")
            End Get
            Set(ByVal Value As String)
                Properties("DomainUID2").SetValue(Value)
            End Set
        End Property

#End Region 'END 2

        Public Property OrderValue() As Integer
            Get
                Return Properties("OrderValue").ToInteger
            End Get
            Set(ByVal Value As Integer)
                ' The value is stored as text and read back through ToInteger.
                Properties("OrderValue").SetValue(Value.ToString)
            End Set
        End Property

        Public Property IsRequired() As Boolean
            Get
                Return Properties("IsRequired").ToBoolean
            End Get
            Set(ByVal Value As Boolean)
                Properties("IsRequired").SetValue(Value)
            End Set
        End Property

#End Region 'Properties

        Public Function GetEnd1() As IObject

            If mobjEnd1 Is Nothing Then
                Dim strOBID As String = OBID1
                ' Only a Nothing OBID returns early, so a blank OBID is still looked up.
                If strOBID Is Nothing Then
                    Return Nothing
                Else
                    'Container Check, container here will be user object container NOT Default portfolio Container
                    If Me.IObject.Container Is Nothing Then
                        mobjEnd1 = MyBase.GetClass().SPFSession.MasterCollection.Item(strOBID)
                    Else
                        mobjEnd1 = Me.IObject.Container.Item(strOBID)
                    End If
                End If
            End If

            Return mobjEnd1

        End Function

        ''' <summary>
        ''' This mirrors GetEnd1 for the End2 side, using OBID2 and mobjEnd2.
        ''' </summary>
        Public Function GetEnd2() As IObject

            If mobjEnd2 Is Nothing Then
                Dim strOBID As String = OBID2
                If strOBID Is Nothing Then
                    Return Nothing
                Else
                    'Container Check, container here will be user object container NOT Default portfolio Container
                    If Me.IObject.Container Is Nothing Then
                        mobjEnd2 = MyBase.GetClass().SPFSession.MasterCollection.Item(strOBID)
                    Else
                        mobjEnd2 = Me.IObject.Container.Item(strOBID)
                    End If
                End If
            End If

            Return mobjEnd2

        End Function

        ''' <summary>
        ''' Unlike the OBID setters, this does no Contains check. It also leaves OBID1, OBID2 and
        ''' the cached ends untouched.
        ''' </summary>
        Public Sub SetRelationships(pobjEnd1 As IObject, pobjEnd2 As IObject)
            pobjEnd1.GetEnd1Relationships.Add(Me)
            pobjEnd2.GetEnd2Relationships.Add(Me)
        End Sub

        'Workaround to Remove Obsolete end info
        Public Sub ClearEnd1()
            ' This only drops the cached end so that the next GetEnd1 resolves it again from
            ' OBID1. The relationship stays in the end's relationship collection.
            mobjEnd1 = Nothing
        End Sub
        Public Sub ClearEnd2()
            mobjEnd2 = Nothing
        End Sub

    End Class


End Namespace

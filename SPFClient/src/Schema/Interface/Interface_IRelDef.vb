Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Model

Namespace Schema.Interface

    ''' <summary>
    ''' IRelDef defines the Relationship between 2 end points, how many of each end point a relationship can have
    ''' </summary>
    ''' <remarks>The unique names assocated with this Interface object are contructed from the class names of the 2 end objects</remarks>
    Public Class IRelDef
        Inherits InterfaceBase

        Public Sub New(ByVal pobjParent As ClassBase)
            MyBase.New("IRelDef", pobjParent)
        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

#Region " Properties "

        ''' <summary>
        ''' This is the IRel interface of the same object. The end OBIDs, UIDs and cached ends live
        ''' there, while cardinality and role names live here.
        ''' </summary>
        Public ReadOnly Property IRel As IRel
            Get
                Return CType(Me.IObject.Interfaces("IRel"), IRel)
            End Get
        End Property

        ''' <summary>
        ''' Minimum number of end1 instances required for a given end2.
        ''' </summary>
        ''' <remarks>Default is 0</remarks>
        Public Property Min1() As String
            Get
                ' All four cardinality bounds are held as strings and are not parsed or checked
                ' here, so callers must convert them.
                Return GetPropertyStringOrBlank("Min1")
            End Get
            Set(ByVal Value As String)
                Properties("Min1").SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Maximum number of end1 instances that can be related to a certain end2.
        ''' </summary>
        ''' <remarks>Default is unlimited</remarks>
        Public Property Max1() As String
            Get
                Return GetPropertyStringOrBlank("Max1")
            End Get
            Set(ByVal Value As String)
                Properties("Max1").SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Minimum number of end2 instances necessary for a given end1.
        ''' </summary>
        ''' <remarks>Default is 0</remarks>
        Public Property Min2() As String
            Get
                Return GetPropertyStringOrBlank("Min2")
            End Get
            Set(ByVal Value As String)
                Properties("Min2").SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Maximum number of end2 instances that can be related to a certain end1.
        ''' </summary>
        ''' <remarks>Default is unlimited</remarks>
        Public Property Max2() As String
            Get
                Return GetPropertyStringOrBlank("Max2")
            End Get
            Set(ByVal Value As String)
                Properties("Max2").SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Not currently used. Can have text provided by the user (as with rel end 2)
        ''' </summary>
        ''' <remarks>
        ''' Context: SPF Projects and Item Selector
        ''' </remarks>
        Public Property Role1() As String
            Get
                ' The role properties read the raw property through ToString, not through
                ' GetPropertyStringOrBlank.
                Return Properties("Role1").ToString
            End Get
            Set(ByVal value As String)
                Properties("Role1").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' This is the raw stored value with no fallback. Role1DisplayAs falls back to Role1 when
        ''' it is empty.
        ''' </summary>
        Public Property Role1DisplayName() As String
            Get
                Return Properties("Role1DisplayName").ToString
            End Get
            Set(ByVal Value As String)
                Properties("Role1DisplayName").SetValue(Value)
            End Set
        End Property
        ''' <summary>
        ''' Predicate/Verb used to reference this end in the line
        ''' </summary>
        ''' <remarks>
        ''' Context: SPF Projects and Item Selector
        ''' </remarks>
        Public Property Role2() As String
            Get
                Return Properties("Role2").ToString
            End Get
            Set(ByVal value As String)
                Properties("Role2").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Preferred Predicate/Verb to be shown to end user on the line
        ''' </summary>
        ''' <remarks>
        ''' Context: SPF Projects and Item Selector
        ''' </remarks>
        Public Property Role2DisplayName() As String
            Get
                Return Properties("Role2DisplayName").ToString
            End Get
            Set(ByVal value As String)
                Properties("Role2DisplayName").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Specialization of Another Relationship Define that exists due to an Instance UID being passed in from PPM.
        ''' This is a diagnostic property only. It is populated on the client
        ''' </summary>
        ''' <remarks></remarks>
        Public Property SpecOfUID() As String
            Get
                Return Properties("SpecOfUID").ToString
            End Get
            Set(ByVal value As String)
                Properties("SpecOfUID").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' This is the ordering of which property types are sorted. lower number is ordered higher. 
        ''' Context: SPF Projects and Projects Role Tree and any other place where PP objects are displayed. Projects and Item Selectior
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Ordering() As Integer
            Get
                ' Ordering is stored as text in the property and is converted to an integer on
                ' each read.
                Return Properties("Ordering").ToInteger
            End Get
            Set(ByVal value As Integer)
                Properties("Ordering").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Interfaces lists all of the interfaces split with a pipe | that govern what interfaces are allowed to be placed on this end of the line
        ''' Context: Projects.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property LinkInterfaces() As String
            Get
                ' The pipe-separated list is kept as a single string and is not split or validated
                ' here.
                Return Properties("LinkInterfaces").ToString
            End Get
            Set(ByVal value As String)
                Properties("LinkInterfaces").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the right value for Display for an End Point of a Definition/ Instance Relationship of an Instance
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' Context: SPF Projects 
        ''' Going forward this should be the ONLY Property (Role2DisplayName) used for Display Purposes
        ''' </remarks>
        Public Property Role2DisplayAs() As String
            Get

                ' An empty display name falls back to the role. With Role2 "Contains" and
                ' Role2DisplayName "", the getter returns "Contains".
                If String.IsNullOrEmpty(Properties("Role2DisplayName").ToString) Then
                    Return Properties("Role2").ToString
                Else
                    Return Properties("Role2DisplayName").ToString
                End If

            End Get
            Set(ByVal value As String)
                ' Only Role2DisplayName is written, and Role2 is never changed. Setting an empty
                ' string makes the getter fall back to Role2 again.
                Properties("Role2DisplayName").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' Returns the right value for Display for an End Point of a Definition/ Instance Relationship of an Instance
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' Context: SPF Projects 
        ''' Going forward this should be the ONLY Property (Role1DisplayName) used for Display Purposes
        ''' </remarks>
        Public Property Role1DisplayAs() As String
            Get

                ' With Role1 "PartOf" and an empty Role1DisplayName, the getter returns "PartOf".
                ' Any non-empty display name wins.
                If String.IsNullOrEmpty(Properties("Role1DisplayName").ToString) Then
                    Return Properties("Role1").ToString
                Else
                    Return Properties("Role1DisplayName").ToString
                End If

            End Get
            Set(ByVal value As String)
                ' Only Role1DisplayName is written, and clearing it restores the fallback to
                ' Role1.
                Properties("Role1DisplayName").SetValue(value)
            End Set
        End Property


#End Region 'Properties

    End Class


End Namespace

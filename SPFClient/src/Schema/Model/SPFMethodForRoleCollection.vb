' Holds SPFMethodForRole entries in a CollectionBase list, along with a query configuration and a
' create configuration that are fixed at construction and exposed read-only. Entries arrive
' through Add overloads that wrap a method and parent, unpack a StructuredObject tree, or append
' an existing entry, and every path ends in List.Add. Lookup by UID scans the list in order. Sort
' reorders the inner list in place using the nested comparer.
Imports Pelrenor.PPM.Common
Namespace Schema.Model
	''' <exclude />
	Public Class SPFMethodForRoleCollection
		Inherits CollectionBase

#Region "Nested Classes"
	Public Class SPFMethodForRoleComparer : Implements IComparer
			
#Region "IComparer Interface"
            ''' <summary>
            ''' This is the non-generic entry point that InnerList.Sort calls. If either argument is
            ''' not an SPFMethodForRole, intValue stays 0, so that pair counts as equal.
            ''' </summary>
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

                Dim intValue As Integer
                If TypeOf x Is SPFMethodForRole And TypeOf y Is SPFMethodForRole Then
                    intValue = Compare(CType(x, SPFMethodForRole), CType(y, SPFMethodForRole))
                End If
                Return intValue

            End Function
            ''' <summary>
            ''' Builds a key for each entry as CascadeName followed by GUIDisplayAs, so cascade "A"
            ''' and display "Edit" give "AEdit", and compares the keys with String.CompareTo, which
            ''' is culture-sensitive. An empty cascade name leaves the display text alone.
            ''' </summary>
            Public Function Compare(ByVal x As SPFMethodForRole, ByVal y As SPFMethodForRole) As Integer

                Dim strX As String = x.SPFMethod.IObject.GUIDisplayAs
                If x.SPFMethod.CascadeName <> ""
                    strX = x.SPFMethod.CascadeName & strX
                End If
                Dim strY As String = y.SPFMethod.IObject.GUIDisplayAs
                If y.SPFMethod.CascadeName <> ""
                    strY = y.SPFMethod.CascadeName & strY
                End If
                Return (strX.CompareTo(strY))

            End Function
#End Region

		End Class
#End Region
#Region "Member Variables"
		Private mobjQueryContext As SPF.Client.Configuration.SPFConfiguration
		Private mobjCreateContext As SPF.Client.Configuration.SPFConfiguration
#End Region


#Region "Constructor"
		Public Sub New(ByVal pobjQueryContext As SPF.Client.Configuration.SPFConfiguration, ByVal pobjCreateContext As SPF.Client.Configuration.SPFConfiguration)
			mobjQueryContext = pobjQueryContext
			mobjCreateContext = pobjCreateContext
		End Sub
#End Region

#Region "Properties"
		Public ReadOnly Property QueryContext As SPF.Client.Configuration.SPFConfiguration
			Get
				Return mobjQueryContext
			End Get
		End Property

		Public ReadOnly Property CreateContext As SPF.Client.Configuration.SPFConfiguration	
			Get
				Return mobjCreateContext
			End Get
		End Property

		''' <summary>
		''' Returns the first entry whose method's IObject.UID equals uid exactly, comparing
		''' case-sensitively. If nothing matches, the loop ends and the getter returns Nothing, the
		''' default value.
		''' </summary>
		Default Public ReadOnly Property Item(ByVal uid As String) As SPFMethodForRole
			Get
				Dim objSPFMethodForRole As SPFMethodForRole
				For Each objSPFMethodForRole In Me
					If objSPFMethodForRole.SPFMethod.IObject.UID = uid	Then
						Return objSPFMethodForRole
					End If
				Next
			End Get	
		End Property					
#End Region

#Region "Methods"
		Public Function Add(ByVal value As SPF.Client.Schema.Interface.ISPFMethod, ByVal parent As SPF.Client.Schema.Interface.IObject) As SPFMethodForRole
			Dim objSPFMethodForRole As New SPFMethodForRole(value, parent)
			Call Add(objSPFMethodForRole)
			Return objSPFMethodForRole
		End Function

		''' <summary>
		''' Reads the ISPFMethod interface from the structured object's IObject and creates the
		''' entry with no parent. It then passes each child's IObject to AddMultiSelectObject in
		''' child order before appending the entry.
		''' </summary>
		Public Function Add(ByVal value As StructuredObject) As SPFMethodForRole
			Dim objSPFMethod As Schema.Interface.ISPFMethod = value.IObject.Interfaces.Item("ISPFMethod")	
			Dim objSPFMFR As New SPFMethodForRole(objSPFMethod, Nothing)
			Dim objSPFMethodForRoleParameter As StructuredObject
			For Each objSPFMethodForRoleParameter In value.Children
				objSPFMFR.AddMultiSelectObject(objSPFMethodForRoleParameter.IObject)
			Next
			Call Add(objSPFMFR)
			Return objSPFMFR
		End Function

		Public Function Add(ByVal value As SPFMethodForRole) As Integer
			Return List.Add(value)
		End Function	

		''' <summary>
		''' Appends each entry of values in enumeration order through the single-entry Add.
		''' </summary>
		Public Sub AddRange(ByVal values As SPFMethodForRoleCollection)
			Dim value As SPFMethodForRole
			For Each value In values
				Call Add(value)
			Next value
		End Sub

		''' <summary>
		''' Sorting InnerList directly bypasses the CollectionBase OnSet and OnInsert hooks.
		''' </summary>
		Public Sub Sort()
			InnerList.Sort(New SPFMethodForRoleComparer)
		End Sub
#End Region

	End Class
End Namespace

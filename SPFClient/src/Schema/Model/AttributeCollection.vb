' Presents every property of every interface on a parent object as one flat, read-only attribute
' collection. Count sums the per-interface property counts. Lookup by name scans the interfaces
' and returns the first match, with two type identifiers special-cased. Lookup by position walks a
' fresh AttributeEnumerator, which snapshots the parent's interface entries on first use and then
' chains each interface's property enumerator in turn.
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema.Model
Imports SPF.SmartComponentModel
Imports System

Namespace Schema.Model
Public Class AttributeCollection
    Implements ISmartAttributeCollection

    Private mobjParent As IObject

#Region "Public Functions And Methods"

    Public Sub New(ByVal pobjParent As IObject)
        mobjParent = pobjParent
    End Sub

    Public ReadOnly Property ParentObject() As IObject
        Get
            Return mobjParent
        End Get
    End Property

    ''' <summary>
    ''' Counts only interface properties; the type attribute served by the string indexer is not
    ''' included.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements ISmartAttributeCollection.Count

        Get
            Dim intCounter As Integer = 0
            With ParentObject.Interfaces.GetEnumerator
                While .MoveNext
                    intCounter += CType(.Value, SPF.Client.Schema.Model.InterfaceBase).Properties.Count
                End While
            End With
            Return intCounter
        End Get

    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements ISmartAttributeCollection.IsSynchronized

        Get
            Return False
        End Get

    End Property

    Public ReadOnly Property SyncRoot() As Object Implements ISmartAttributeCollection.SyncRoot

        Get
            Return Me
        End Get

    End Property

    ''' <summary>
    ''' Walks a new enumerator up to index, so each call costs time in proportion to index; a
    ''' negative or too-large index leaves objAttr as Nothing. For index 2 the loop advances three
    ''' times and captures the third attribute.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As ISmartAttribute Implements ISmartAttributeCollection.Item

        Get

            Dim objAttr As ISmartAttribute = Nothing
            With Me.GetEnumerator
                Dim iCounter As Integer

                While iCounter <= index AndAlso .MoveNext
                    If iCounter = index Then
                        objAttr = .Attribute
                    End If
                    iCounter += 1
                End While

            End With
            Return objAttr

        End Get

    End Property

    Default Public ReadOnly Property Item(ByVal id As String) As ISmartAttribute Implements ISmartAttributeCollection.Item
        Get
            Dim objAttr As SPF.SmartComponentModel.ISmartAttribute = Nothing

            ' Either identifier, in any letter case, maps to the parent's Type attribute, which is
            ' marked read-only on every such lookup; id must not be Nothing because ToUpper is
            ' called on it.
            If id.ToUpper = "CLASSDEFINITIONUID" Or id.ToUpper = "OBJDEFUID" Then
                objAttr = Me.ParentObject.Type
                objAttr.IsReadOnly = True
            Else
                With ParentObject.Interfaces.GetEnumerator
                    While .MoveNext
                        Dim objInterface As SPF.Client.Schema.Model.InterfaceBase = CType(.Value, SPF.Client.Schema.Model.InterfaceBase)
                        ' The first interface in enumeration order that holds the name wins, so a
                        ' name shared by several interfaces resolves to the earlier one; no match
                        ' returns Nothing.
                        If objInterface.Properties.Contains(id) Then
                            objAttr = objInterface.Properties.Item(id)
                            Exit While
                        End If
                    End While
                End With
            End If

            Return objAttr
        End Get
    End Property

    ''' <summary>
    ''' Chains the property enumerators of the parent's interfaces into one sequence;
    ''' mintInterfaceCounter indexes the interface whose properties mobjEnumerator is walking.
    ''' </summary>
    Private Class AttributeEnumerator
        Implements SPF.SmartComponentModel.ISmartAttributeEnumerator
        Private mobjEnumerator As System.Collections.IEnumerator
        Private mobjParentCollection As AttributeCollection
        Private mobjInterfaces() As System.Collections.DictionaryEntry
        Private mintInterfaceCounter As Integer = 0

        Public Sub New(ByVal pobjParentCollection As AttributeCollection)
            mobjParentCollection = pobjParentCollection
        End Sub

        Public ReadOnly Property Current() As Object Implements ISmartAttributeEnumerator.Current

            Get
                With Me.GetEnumerator
                    Return .Current
                End With
            End Get

        End Property

        ''' <summary>
        ''' Return current Attribute
        ''' </summary>
        Public ReadOnly Property Attribute() As ISmartAttribute Implements ISmartAttributeEnumerator.Attribute

            Get
                With Me.GetEnumerator
                    ' Property enumerators may yield dictionary entries or attributes directly;
                    ' entries are unwrapped to their value.
                    If TypeOf .Current Is DictionaryEntry Then
                        Dim objEntry As DictionaryEntry = DirectCast(.Current, DictionaryEntry)
                        Return DirectCast(objEntry.Value(), ISmartAttribute)
                    Else
                        Return DirectCast(.Current, ISmartAttribute)
                    End If
                End With

            End Get

        End Property

        Public Function MoveNext() As Boolean Implements ISmartAttributeEnumerator.MoveNext

            ' When the current interface's properties run out, moves to the next interface and
            ' tries again, so interfaces with no properties are skipped. For interfaces with 2, 0
            ' and 1 properties, calls return true three times, then false.
            While Not Me.GetEnumerator.MoveNext And mintInterfaceCounter < mobjInterfaces.Length
                mintInterfaceCounter += 1
                If mintInterfaceCounter < mobjInterfaces.Length Then
                    mobjEnumerator = CType(mobjInterfaces(mintInterfaceCounter).Value, SPF.Client.Schema.Model.InterfaceBase).Properties.GetEnumerator
                Else
                    Return False
                End If
            End While

            Return mintInterfaceCounter < mobjInterfaces.Length

        End Function

        Public Sub Reset() Implements ISmartAttributeEnumerator.Reset

            ' Clearing both fields makes the next GetEnumerator call take a fresh snapshot of the
            ' interfaces.
            mobjEnumerator = Nothing
            mintInterfaceCounter = 0

        End Sub

        Private Function GetEnumerator() As System.Collections.IEnumerator

            ' Initialises lazily on the first call after construction or Reset. It copies the
            ' interface entries into an array and starts on the first interface's properties; with
            ' no interfaces it enumerates the empty array, so MoveNext returns false.
            If mobjEnumerator Is Nothing AndAlso mintInterfaceCounter = 0 Then
                ReDim mobjInterfaces(mobjParentCollection.ParentObject.Interfaces.Count - 1)
                mobjParentCollection.ParentObject.Interfaces.CopyTo(mobjInterfaces, 0)
                mintInterfaceCounter = 0
                If mobjInterfaces.Length = 0 Then
                    mobjEnumerator = mobjInterfaces.GetEnumerator
                Else
                    mobjEnumerator = CType(mobjInterfaces(mintInterfaceCounter).Value, SPF.Client.Schema.Model.InterfaceBase).Properties.GetEnumerator
                End If
            End If

            Return mobjEnumerator

        End Function

    End Class
#End Region

#Region "Private Functions And Methods"

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ISmartAttributeCollection.CopyTo
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Routes the non-generic IEnumerable request to the same enumerator so For Each works on the
    ''' collection.
    ''' </summary>
    Private Function GetEnumeratorNonGeneric() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As ISmartAttributeEnumerator Implements ISmartAttributeCollection.GetEnumerator

        Return New AttributeEnumerator(Me)

    End Function

#End Region

End Class
End Namespace

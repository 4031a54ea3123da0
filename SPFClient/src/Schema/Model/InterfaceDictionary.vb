Imports System.Reflection

Namespace Schema.Model
    ''' <summary>
    ''' The interfaces of one object, keyed by interface definition UID in the order they were
    ''' added. A new interface is built as the wrapper class of the same name (IRel, ISPFFile...)
    ''' when this assembly has one, and as InterfaceDefault otherwise.
    ''' </summary>
    Public Class InterfaceDictionary
        Implements IEnumerable

        Private Shared mobjWrapperTypes As New Dictionary(Of String, ConstructorInfo)
        Private mobjParent As ClassBase
        Private mobjItems As New Specialized.OrderedDictionary

        Public Sub New(ByVal pobjParent As ClassBase)
            mobjParent = pobjParent
        End Sub

        ''' <summary>
        ''' Returns the interface, adding it when the object does not have it yet.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal pstrInterfaceDefinitionUID As String) As IInterface
            Get
                Return Item(pstrInterfaceDefinitionUID, True)
            End Get
        End Property

        ''' <summary>
        ''' With pblnCreate False a missing interface gives Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal pstrInterfaceDefinitionUID As String, ByVal pblnCreate As Boolean) As IInterface
            Get
                Dim objInterface As IInterface = CType(mobjItems(pstrInterfaceDefinitionUID), IInterface)
                If objInterface Is Nothing AndAlso pblnCreate Then objInterface = Add(pstrInterfaceDefinitionUID)
                Return objInterface
            End Get
        End Property

        Public ReadOnly Property ISPFDisplayOverride() As IInterface
            Get
                Return Item("ISPFDisplayOverride", False)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mobjItems.Count
            End Get
        End Property

        Public Function Contains(ByVal pstrInterfaceDefinitionUID As String) As Boolean
            Return mobjItems.Contains(pstrInterfaceDefinitionUID)
        End Function

        ''' <summary>
        ''' Adds the interface to the object; an interface it already has is returned as it is.
        ''' </summary>
        Public Function Add(ByVal pstrInterfaceDefinitionUID As String) As IInterface
            Dim objInterface As IInterface = CType(mobjItems(pstrInterfaceDefinitionUID), IInterface)
            If objInterface Is Nothing Then
                objInterface = CreateInterface(pstrInterfaceDefinitionUID, mobjParent)
                mobjItems.Add(pstrInterfaceDefinitionUID, objInterface)
            End If
            Return objInterface
        End Function

        ''' <summary>
        ''' Holds an existing interface (of this or another object) under its UID.
        ''' </summary>
        Public Sub Add(ByVal pobjInterface As IInterface)
            mobjItems(pobjInterface.InterfaceDefinitionUID) = pobjInterface
        End Sub

        Public Sub Remove(ByVal pstrInterfaceDefinitionUID As String)
            mobjItems.Remove(pstrInterfaceDefinitionUID)
        End Sub

        Public Sub Remove(ByVal pobjInterface As IInterface)
            mobjItems.Remove(pobjInterface.InterfaceDefinitionUID)
        End Sub

        ''' <summary>
        ''' Copies the entries as DictionaryEntry values (key = UID, value = interface).
        ''' </summary>
        Public Sub CopyTo(ByVal parrTarget As Array, ByVal pintIndex As Integer)
            mobjItems.CopyTo(parrTarget, pintIndex)
        End Sub

        Public Function GetEnumerator() As IDictionaryEnumerator
            Return New ValueEnumerator(mobjItems.GetEnumerator)
        End Function

        Private Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Builds the wrapper for an interface name: a public InterfaceBase subclass of that name
        ''' in SPF.Client.Schema.Interface (or SPF.Client) taking the owning ClassBase, else
        ''' InterfaceDefault.
        ''' </summary>
        Public Shared Function CreateInterface(ByVal pstrInterfaceDefinitionUID As String, ByVal pobjParent As ClassBase) As IInterface
            Dim objConstructor As ConstructorInfo = Nothing
            SyncLock mobjWrapperTypes
                If Not mobjWrapperTypes.TryGetValue(pstrInterfaceDefinitionUID, objConstructor) Then
                    For Each strNamespace As String In {"SPF.Client.Schema.Interface.", "SPF.Client."}
                        Dim objType As Type = GetType(InterfaceDictionary).Assembly.GetType(strNamespace & pstrInterfaceDefinitionUID)
                        If objType IsNot Nothing AndAlso GetType(InterfaceBase).IsAssignableFrom(objType) AndAlso Not objType.IsAbstract Then
                            objConstructor = objType.GetConstructor({GetType(ClassBase)})
                            If objConstructor IsNot Nothing Then Exit For
                        End If
                    Next
                    mobjWrapperTypes(pstrInterfaceDefinitionUID) = objConstructor
                End If
            End SyncLock
            If objConstructor Is Nothing Then
                Return New SPF.Client.Schema.Interface.InterfaceDefault(pstrInterfaceDefinitionUID, pobjParent)
            End If
            Return CType(objConstructor.Invoke({pobjParent}), IInterface)
        End Function

    End Class
End Namespace

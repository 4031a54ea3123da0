Option Explicit On
Imports SPF.Client.Administration
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema.Model

Namespace Schema.Collection
   ''' <summary>
   ''' Holds the Rels of one parent object seen from one end (Type). It returns their ends or the
   ''' Rels of a def, asking the server when needed.
   ''' </summary>
   Public Class RelDictionary
      Inherits ObjectDictionary
      Implements IRelDictionary

#Region " Declarations "

      Private mobjType As RelDictionaryTypes
      Private mobjComparer As IComparer
      ''' <summary>
      ''' Set only through SetParent. GetRels dereferences it for Auto and Server sources, so it
      ''' must be set before those calls.
      ''' </summary>
      Private mobjParent As IObject

#End Region

#Region " Constructors "

      Public Sub New(ByVal pobjType As RelDictionaryTypes, ByVal pobjSession As SPFSession)
         MyBase.New(pobjSession)
         mobjType = pobjType
      End Sub

#End Region

#Region " Properties "

      Public ReadOnly Property Type() As RelDictionaryTypes
         Get
            Return mobjType
         End Get
      End Property

      Public ReadOnly Property Parent As IObject Implements IRelDictionary.Parent
         Get
            Return mobjParent
         End Get
      End Property

#End Region

#Region " Public Methods "

      Public Shadows Sub AddRange(value As IRelDictionary) Implements IRelDictionary.AddRange

         MyBase.AddRange(value)

      End Sub

      ''' <summary>
      ''' Add a rel to the relationship dictionary
      ''' </summary>
      ''' <param name="value">The rel to add</param>
      Public Overridable Overloads Sub Add(ByVal value As IRel) Implements IRelDictionary.Add

         ' Entries are keyed by the Rel's IObject, so adding or removing the IRel or its IObject
         ' affects the same entry.
         Add(value.IObject)

      End Sub

      ''' <summary>
      ''' Remove a rel from the relationship dictionary
      ''' </summary>
      ''' <param name="value">The rel to remove</param>
      Public Overridable Overloads Sub Remove(ByVal value As IRel) Implements IRelDictionary.Remove

         Remove(value.IObject)

      End Sub

      ''' <summary>
      ''' Return a reference to the relationship interface of the requested object
      ''' </summary>
      ''' <param name="index">1 based index</param>
      ''' <value>IRel interface of the requested object</value>
      ''' <returns>IRel interface of the requested object</returns>
        Public Shadows ReadOnly Property Item(ByVal index As Integer) As IRel
            ' This is overriding the base class implementation
            Get
                Return CType(MyBase.Item(index).Interfaces("IRel"), IRel)
            End Get
        End Property

      ''' <summary>
      ''' For Each over a RelDictionary gives the IRel interface of each relationship, from a
      ''' snapshot, so the loop may change the dictionary.
      ''' </summary>
      Public Shadows Function GetEnumerator() As IEnumerator
         Dim lstRels As New List(Of IRel)
         Dim objEnumerator As IObjectEnumerator = MyBase.GetEnumerator()
         While objEnumerator.MoveNext
            lstRels.Add(objEnumerator.Value)
         End While
         Return lstRels.GetEnumerator()
      End Function

      Public Overridable Overloads Function GetEnd1s() As IObjectDictionary Implements IRelDictionary.GetEnd1s

         Return GetEnd1s(New ObjectDictionary(SPFSession))

      End Function

      ''' <summary>
      ''' The Sorted flag is copied only when true. A Rel whose end is already in the target is
      ''' skipped by matching the "Item has already been added" message text. Any other
      ''' ArgumentException is rethrown.
      ''' </summary>
      Public Overridable Overloads Function GetEnd1s(ByVal lobjTarget As IObjectDictionary) As IObjectDictionary Implements IRelDictionary.GetEnd1s
         ' Iterate through this collection of IRels copying the end1s into lobjTarget       
         If Me.Sorted Then lobjTarget.Sorted = True

         For Each objIRel As IRel In Me
            Try
               Dim objItem As IObject = objIRel.GetEnd1()
               lobjTarget.Add(objItem)
            Catch ex As ArgumentException
               If ex.Message.StartsWith("Item has already been added") Then
                  Debug.Print("Item has already been added '" & ex.Source & "'")
               Else
                  Throw
               End If
            End Try
         Next

         Return lobjTarget

      End Function

      Public Overloads Function GetEnd2s() As Schema.Collection.IObjectDictionary Implements Schema.Collection.IRelDictionary.GetEnd2s

         Return GetEnd2s(New ObjectDictionary(SPFSession))

      End Function

      ''' <summary>
      ''' Same duplicate handling as GetEnd1s, applied to end2s.
      ''' </summary>
      Public Overridable Overloads Function GetEnd2s(ByVal lobjTarget As IObjectDictionary) As IObjectDictionary Implements IRelDictionary.GetEnd2s
         ' Iterate through this collection of IRels copying the end2s into lobjTarget

         If Sorted Then lobjTarget.Sorted = True

         For Each objIRel As IRel In Me
            Try
               lobjTarget.Add(objIRel.GetEnd2())
            Catch ex As ArgumentException
               If ex.Message.StartsWith("Item has already been added") Then
                  Debug.Print("Item has already been added '" & ex.Source & "'")
               Else
                  Throw
               End If
            End Try
         Next

         Return lobjTarget

      End Function

      ''' <summary>
      ''' Return a dictionary of Rels with the specified DefUID
      ''' </summary>
      ''' <param name="pstrDefUID">Relationship DefUID to get</param>
      ''' <returns>Dictionary of Rels with the specified DefUID</returns>
      Public Function GetRels(ByVal pstrDefUID As String) As IRelDictionary Implements IRelDictionary.GetRels

         Return GetRels(pstrDefUID, ExpandRelationSource.Auto)

      End Function

      ''' <summary>
      ''' Return a dictionary of Rels with the specified DefUID, sort result
      ''' </summary>
      ''' <param name="pstrDefUID">Relationship DefUID to get</param>
      ''' <param name="pblnSort">True to sort result</param>
      ''' <returns>Dictionary of Rels with the specified DefUID</returns>
      Public Function GetRels(ByVal pstrDefUID As String, ByVal pblnSort As Boolean) As IRelDictionary Implements IRelDictionary.GetRels

         Dim lobjRetVal As IRelDictionary
         lobjRetVal = GetRels(pstrDefUID, ExpandRelationSource.Auto)

         ' Sorting applies to the returned dictionary and leaves this one unchanged.
         If pblnSort Then lobjRetVal.Sort()

         Return lobjRetVal

      End Function

      ''' <summary>
      ''' Return a dictionary of Rels with the specified DefUID, sort result
      ''' </summary>
      ''' <param name="pstrDefUID">Relationship DefUID to get</param>
      ''' <param name="ptypSource">Relationship source</param>
      ''' <param name="pblnSort">True to sort result</param>
      ''' <returns>Dictionary of Rels with the specified DefUID</returns>
      Public Function GetRels(ByVal pstrDefUID As String, ByVal ptypSource As ExpandRelationSource, ByVal pblnSort As Boolean) As IRelDictionary Implements IRelDictionary.GetRels

         Dim lobjRetVal As IRelDictionary

         lobjRetVal = GetRels(pstrDefUID, ptypSource)

         If pblnSort Then lobjRetVal.Sort()

         Return lobjRetVal

      End Function

      Public Function GetRels(ByVal pstrDefUID As String, ByVal ptypSource As ExpandRelationSource) As IRelDictionary Implements IRelDictionary.GetRels
         ' Return a dictionary of Rels with the specified DefUID, applied to this end of the relationship with the other defuids specialized from this one

         Return GetRels(pstrDefUID, ptypSource, "")

      End Function

      Public Function GetRels(ByVal pstrDefUID As String, ByVal ptypSource As ExpandRelationSource, ByVal pstrColumnSetName As String) As IRelDictionary Implements IRelDictionary.GetRels
         Dim blnServer As Boolean
         Dim typDirection As ExpandRelationDirection

         ' End2s expands from UID2 to UID1. End1s and Relation both expand from UID1 to UID2.
         Select Case Type
            Case RelDictionaryTypes.End1s
               typDirection = ExpandRelationDirection.UID1To2
            Case RelDictionaryTypes.End2s
               typDirection = ExpandRelationDirection.UID2To1
            Case RelDictionaryTypes.Relation
               typDirection = ExpandRelationDirection.UID1To2
         End Select
         
        ' Determine whether or not to expand using the server        
        ' if we're auto in all probability we will return false, if we can't get from the server
        Select Case ptypSource

            Case ExpandRelationSource.Auto
                ' "EDG" defs are checked against expanded path defs, and other defs against rel
                ' defs in the chosen direction. A Created parent is never sent to the server.
                If pstrDefUID.StartsWith("EDG") Then
                    blnServer = Not (Parent.Status = ObjectStatus.Created OrElse Parent.IsPathDefExpanded(pstrDefUID))
                Else
                    blnServer = Not (Parent.Status = ObjectStatus.Created OrElse Parent.IsRelDefExpanded(pstrDefUID, typDirection))
                End If

            Case ExpandRelationSource.Client
                blnServer = False

            Case ExpandRelationSource.Server
                blnServer = True

        End Select

        ' Prepare lstDefs
        Dim lstDefs As New Specialized.StringCollection
        lstDefs.Add(pstrDefUID)
        ' Specialized defs also match. For example, asking for def A, where the session lists B
        ' and C as specialized from A, returns Rels of A, B and C.
        If SPFSession.SpecializedRelDefs.ContainsKey(pstrDefUID) Then
            For Each objKVP As KeyValuePair(Of String, String) In SPFSession.SpecializedRelDefs(pstrDefUID)
                lstDefs.Add(objKVP.Value)
            Next
        End If

        ' The client path returns a new dictionary holding the same Rel objects.
        If Not blnServer Then

            ' Simply return the Relationships in this dictionary
            Dim dctTemp As New RelDictionary(Type, SPFSession)
            For Each objRel As IRel In Me
                If lstDefs.Contains(objRel.DefUID) Then
                    dctTemp.Add(objRel)
                End If
            Next
            Return dctTemp

        Else
            ' Call the server

            ' Return a collection of Rels of the specified type
            ' Note that sending the relationship as a +RelDefUID or -RelDefUID to the server
            ' will only return the Ids for the other end of the Rels.

            Dim lobjRetVal As New RelDictionary(Type, SPFSession)
            ' This snapshot of local Rels is taken before the server call and is used to find Rels
            ' the server no longer returns.
            For Each objRel As IRel In Me
                If lstDefs.Contains(objRel.DefUID) Then
                    lobjRetVal.Add(objRel)
                End If
            Next

            ' Prepare defUID if not an EDG already
            Dim strDefUID As String = pstrDefUID
            ' End1s adds "+" and End2s adds "-", so def "R" is sent as "+R" or "-R". Relation and
            ' "EDG" defs are sent unchanged.
            If Not strDefUID.StartsWith("EDG") Then
                If Type = RelDictionaryTypes.End1s Then
                    strDefUID = "+" & strDefUID
                ElseIf Type = RelDictionaryTypes.End2s Then
                    strDefUID = "-" & strDefUID
                End If
            End If

            Dim objServerItems As IObjectDictionary = SPFSession.ExpandRelation(Parent, strDefUID, pstrColumnSetName, Parent.Container)

            ' Now go through the collection and delete any Rels not returned 
            ' from the server. The client copy will have been updated with 
            ' any new Rels
            For Each objRel As IRel In lobjRetVal
                If Not objServerItems.ContainsByObid(objRel.IObject.OBID) Then
                    ' Removal is from this dictionary, by OBID. The loop walks the snapshot, so
                    ' this dictionary can change during it.
                    Remove(objRel.IObject.OBID)
                End If
            Next
            ' Mark parent object as having been expanded with this relationship definition 
            If Not Parent.ExpandedPathDefs.Contains(strDefUID) Then
                Parent.ExpandedPathDefs.Add(strDefUID)
            End If

            ' The result is re-read from the client side so it includes Rels the expansion added
            ' and excludes those just removed.
            Return GetRels(pstrDefUID, ExpandRelationSource.Client)

        End If

      End Function

      Public Overloads Function GetRel(ByVal pstrDefUID As String) As IRel Implements IRelDictionary.GetRel

         Return GetRel(pstrDefUID, ExpandRelationSource.Auto)

      End Function

      Public Overloads Function GetRel(ByVal pstrDefUID As String, ByVal ptypSource As ExpandRelationSource) As IRel Implements IRelDictionary.GetRel

         Dim colIRels As IRelDictionary

         Dim lobjRetVal As IRel

         ' Return a dictionary of Rels with the specified DefUID, applied to this end of the relationship with the other defuids specialized from this one
         colIRels = GetRels(pstrDefUID, ptypSource)

         ' With no match the result is Nothing. With several matches, the first in dictionary
         ' order is returned.
         If colIRels Is Nothing Then

            lobjRetVal = Nothing

            ' In non connected toolkit, we may not know the related object so cannot validate

         ElseIf colIRels.Count > 0 Then

            lobjRetVal = colIRels.Item(0)

         End If

         Return lobjRetVal

      End Function

      Public Overloads Function GetRel(ByVal pstrDefUID As String, ByVal pstrEnd2UID As String) As Schema.Interface.IRel Implements Schema.Collection.IRelDictionary.GetRel

         For Each objIRel As IRel In Me
            ' The arguments are Like patterns, so "*" matches any value and "?" matches one
            ' character. For example, GetRel("*", uid) returns the first Rel to uid of any def.
            If objIRel.DefUID Like pstrDefUID And objIRel.UID2 Like pstrEnd2UID Then
               Return objIRel
            End If
         Next

         Return Nothing

      End Function

      Public Overloads Function GetRel(ByVal pstrEnd1UID As String, ByVal pstrDefUID As String, ByVal pstrEnd2UID As String) As Schema.Interface.IRel Implements Schema.Collection.IRelDictionary.GetRel

         For Each objIRel As IRel In Me
            ' The same Like pattern rules apply to all three arguments.
            If objIRel.UID1 Like pstrEnd1UID And objIRel.DefUID Like pstrDefUID And objIRel.UID2 Like pstrEnd2UID Then
               Return objIRel
            End If
         Next

         Return Nothing

      End Function

      Public Overloads Function Contains(ByVal value As IRel) As Boolean Implements IRelDictionary.Contains

         ' Checks if the container contains one and only one referece to the object
         Return Contains(value.IObject)

      End Function

      ''' <summary>
      ''' Always sorts with RelComparer.
      ''' </summary>
      Public Overrides Sub Sort()
         MyBase.Sort(New RelComparer)
      End Sub

#End Region

#Region " Friend Methods "
      ''' <summary>
      ''' Set the parent object of this dictionary
      ''' </summary>
      ''' <param name="value">Parent object</param>
      ''' <remarks>Friend no longer public, not used outside of the the object assembly</remarks>
      Protected Friend Sub SetParent(ByVal value As IObject)
            mobjParent = value
      End Sub

#End Region


   End Class
End Namespace

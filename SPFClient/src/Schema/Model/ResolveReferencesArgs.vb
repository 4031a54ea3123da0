' Bundles four object dictionaries produced while resolving references, together with a Continue
' flag. The dictionaries hold missing references, duplicate references, new reference
' relationships and relationships to delete. They are fixed at construction and exposed read-only.
' Continue stays writable so that a handler can record its decision for the raising code.
Imports SPF.Client.Schema.Interface
Imports SPF.Client.Schema.Collection

Namespace Schema.Model

    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' A class to pass information about resolve reference problems encountered to the client in accordance
    ''' with SPF Client requirement CL.SPF.120.
    ''' </summary>
    ''' <remarks>
    ''' Resaonbly simple.
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------------
    Public Class ResolveReferencesArgs
        Inherits EventArgs

#Region "member variables and constructor"
        Private mobjMissingRefs As IObjectDictionary
        Private mobjDuplicateRefs As IObjectDictionary
        Private mobjNewRefRels As IObjectDictionary
        Private mobjRelsToDelete As IObjectDictionary
        Private mblnContinue As Boolean

        ''' <summary>
        ''' The dictionaries are stored by reference, not copied, so a handler that edits one
        ''' changes the same instance that the raising code holds.
        ''' </summary>
        Public Sub New(ByVal pobjMissingRefs As IObjectDictionary, _
                       ByVal pobjDuplicateRefs As IObjectDictionary, _
                       ByVal pobjNewRefRels As IObjectDictionary, _
                       ByVal pobjRelsToDelete As IObjectDictionary)
            mobjMissingRefs = pobjMissingRefs
            mobjDuplicateRefs = pobjDuplicateRefs
            mobjNewRefRels = pobjNewRefRels
            mobjRelsToDelete = pobjRelsToDelete
            ' Set through the property and defaults to True, so a handler that leaves it alone
            ' signals to go on; only an explicit False changes it.
            [Continue] = True
        End Sub
#End Region

#Region "external properties"
        ReadOnly Property MissingRefs() As IObjectDictionary
            Get
                Return mobjMissingRefs
            End Get
        End Property

        ReadOnly Property DuplicateRefs() As IObjectDictionary
            Get
                Return mobjDuplicateRefs
            End Get
        End Property

        ReadOnly Property NewRefRels() As IObjectDictionary
            Get
                Return mobjNewRefRels
            End Get
        End Property

        ReadOnly Property RelsToDelete() As IObjectDictionary
            Get
                Return mobjRelsToDelete
            End Get
        End Property

        Public Property [Continue]() As Boolean
            Get
                Return mblnContinue
            End Get
            Set(ByVal Value As Boolean)
                mblnContinue = Value
            End Set
        End Property
#End Region

    End Class
End Namespace

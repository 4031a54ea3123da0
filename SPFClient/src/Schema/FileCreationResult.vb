' Immutable holder for a file object, its file type and a relationship, set once in the
' constructor and read through read-only properties.
Imports SPF.Client.Schema.Interface
Namespace Schema
    Public Class FileCreationResult

        Private mobjFile As IObject
        Private mobjFileType As ISPFFileType
        Private mobjRel As IRel

        ''' <summary>
        ''' Arguments are stored as given, with no null checks.
        ''' </summary>
        Public Sub New(ByVal pobjFileObject As IObject, ByVal pobjFileType As ISPFFileType, ByVal pobjRel As IRel)
            Me.mobjFile = pobjFileObject
            Me.mobjFileType = pobjFileType
            Me.mobjRel = pobjRel
        End Sub

        Public ReadOnly Property File() As IObject
            Get
                Return Me.mobjFile
            End Get
        End Property

        Public ReadOnly Property FileType() As ISPFFileType
            Get
                Return Me.mobjFileType
            End Get
        End Property

        ''' <summary>
        ''' Returns the IRel passed as the constructor's third argument.
        ''' </summary>
        Public ReadOnly Property RelFileFileType() As IRel
            Get
                Return Me.mobjRel
            End Get
        End Property

    End Class

End Namespace

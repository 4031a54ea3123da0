Namespace Schema.Collection

#Region "Public Enums"
    ''' <summary>
    ''' Specifies the search types supported for querying objects within a collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum QueryTypes
        ''' <summary>
        ''' Values follow declaration order (OBID = 0, Index = 3). Reordering members changes any
        ''' value stored as an integer.
        ''' </summary>
        OBID
        UID
        Name
        Index
        ClassDefinitionUID
    End Enum

    ''' <summary>
    ''' The default value is End1s, not Unknown, because Unknown is declared last.
    ''' </summary>
    Public Enum RelDictionaryTypes
        End1s
        End2s
        Unknown
        Relation
    End Enum

    ''' <summary>
    ''' Determines how to write the node.
    ''' </summary>
    ''' <remarks>When writing the internal object collection node, used by the dictionary loader for on-demand object creation, and avoiding object consumption, we want the internal node writer to be more compact.</remarks>
    Public Enum NodeOutputTypes
        ''' <summary>
        ''' Normal is the default value.
        ''' </summary>
        Normal
        ''' <summary>
        ''' Reduced output, used when writing the internal object collection node.
        ''' </summary>
        ''' <remarks>This change was created to reduce the size of the dataset originally flooded from the server, to prevent node limit issues.</remarks>
        InternalLoader
        ' The names the data layer (004) uses for its WizardProcessor commits.
        LightWeight = InternalLoader
        Full = InternalLoader
        XmlBasic = InternalLoader
    End Enum

#End Region

End Namespace

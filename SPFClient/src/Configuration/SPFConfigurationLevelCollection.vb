Namespace Configuration
    ''' <summary>
    ''' Only the Friend Add sets each level's back reference to this collection; the indexer setter
    ''' does not set it.
    ''' </summary>
    Public Class SPFConfigurationLevelCollection
        Inherits ArrayList

#Region "Member variables"

        Private mobjSPFConfiguration As SPFConfiguration

#End Region

#Region "Create/Destroy"
        Friend Sub New(ByRef pobjSPFConfiguration As SPFConfiguration)
            '-------------------------------------------------------------------------------------
            'Purpose Constructor.
            '-------------------------------------------------------------------------------------
            mobjSPFConfiguration = pobjSPFConfiguration
        End Sub
#End Region

#Region "Public Properties"
        ''' <summary>The collection level representing the project item.
        ''' </summary>
        Public ReadOnly Property Project() As SPFConfigurationLevel
            Get
                '-------------------------------------------------------------------------------------
                'Purpose Returns the level representing the residing project.
                '-------------------------------------------------------------------------------------

                'Declare Variables
                Dim mobjConfigIndex As SPFConfigurationLevel

                'Step through the configuration levels and return the first level
                'that has the IProject interface or whose ClassDefinitionUID contains "Project".
                For Each mobjConfigIndex In Me
                    ' Levels are checked in list order and the first match by either test wins, so
                    ' a name match on an earlier level beats an interface match on a later one.
                    ' Each level checked loads its ConfigItem through the session.
                    If mobjConfigIndex.ConfigItem.Interfaces.Contains("IProject") Then
                        Return mobjConfigIndex
                    ElseIf Not mobjConfigIndex.ConfigItem.ClassDefinitionUID.IndexOf("Project") = -1 Then
                        Return mobjConfigIndex
                    End If
                Next

                ' Also returned for an empty collection.
                Return Nothing
            End Get
        End Property
        ''' <summary>The collection level representing the Plant item.
        ''' </summary>
        Public ReadOnly Property Plant() As SPFConfigurationLevel
            Get
                '-------------------------------------------------------------------------------------
                'Purpose Returns the level representing the residing Plant.
                '-------------------------------------------------------------------------------------

                'Declare Variables
                Dim mobjConfigIndex As SPFConfigurationLevel

                'Step through the configuration levels and return the first level
                'that has the IPlant interface or whose ClassDefinitionUID contains "Plant".
                For Each mobjConfigIndex In Me
                    ' Levels are checked in list order, and the first one matching either test is
                    ' returned.
                    If mobjConfigIndex.ConfigItem.Interfaces.Contains("IPlant") Then
                        Return mobjConfigIndex
                    ElseIf Not mobjConfigIndex.ConfigItem.ClassDefinitionUID.IndexOf("Plant") = -1 Then
                        Return mobjConfigIndex
                    End If
                Next

                ' Also returned for an empty collection.
                Return Nothing
            End Get
        End Property
        ''' <summary>The SPFConfiguration object containing the level collection.
        ''' Set when the level collection is added to the SPFConfiguration.
        ''' </summary>
        Public ReadOnly Property SPFConfiguration() As SPFConfiguration
            Get
                '-------------------------------------------------------------------------------------
                'Purpose Returns the collection's configuration.
                '-------------------------------------------------------------------------------------
                Return mobjSPFConfiguration
            End Get
        End Property
        ''' <summary>Indexer to retrieve configuration levels from the collection.
        ''' </summary>
        Default Public Shadows Property Item( _
                        ByVal index As Int32) As SPFConfigurationLevel
            Get
                '-------------------------------------------------------------------------------------
                'Purpose Indexer.  This allows VB to reference items in the collection with
                '        syntax like ArrayName(index)
                '-------------------------------------------------------------------------------------
                Return CType(MyBase.Item(index), SPFConfigurationLevel)
            End Get
            Set(ByVal Value As SPFConfigurationLevel)
                MyBase.Item(index) = Value
            End Set
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>Adds a level to the collection.  Declared Friend so that the collection cannot be
        '''        manipulated from outside the assembly.
        ''' </summary>
        Friend Function Add(ByRef pobjSPFConfigurationLevel As SPFConfigurationLevel) As Integer
            ' The back reference is set before the level is added, so the level already points to
            ' this collection when it is stored.
            pobjSPFConfigurationLevel.SPFConfigurationLevelCollection = Me
            Return MyBase.Add(pobjSPFConfigurationLevel)
        End Function
#End Region

    End Class
End Namespace

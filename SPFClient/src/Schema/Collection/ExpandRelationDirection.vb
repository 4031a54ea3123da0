Option Infer On
Option Strict On
Option Explicit On

Namespace Schema.Collection
    ''' <summary>
    ''' UID1To2 = 0 is the value an unset field holds.
    ''' </summary>
    Public Enum ExpandRelationDirection
        UID1To2
        UID2To1
        ' The names the data layer (004) uses: End1 and Both expand from End1, End2 from End2.
        End1 = UID1To2
        End2 = UID2To1
        Both = UID1To2
    End Enum

    ''' <summary>
    ''' Auto = 0 is the value an unset field holds.
    ''' </summary>
    Public Enum ExpandRelationSource
        Auto
        Client
        Server
        ' The names the data layer (004) uses: a refresh from the server (or as of today) is Server,
        ' a read of the cached relationships only is Client, and every other name is Auto.
        cExpandAll = Server
        ldsEnd1Relationship = Server
        Today = Server
        Cache = Client
        OnScreen = Client
        ldsUndefined = Auto
        cExpandDatabaseThenLocal = Auto
        Dest = Auto
        RelationOwner = Auto
        Both = Auto
        End1 = Auto
        EndTwo = Auto
        Origin = Auto
        Source = Auto
        Definition = Auto
        Latest = Auto
        All = Auto
        AllItems = Auto
        Id = Auto
        Neither = Auto
        expand_all = Auto
        expand_source_rel_attribute_set = Auto
        UserAccessApplyingRelationshipEffectivity = Auto
    End Enum
End Namespace

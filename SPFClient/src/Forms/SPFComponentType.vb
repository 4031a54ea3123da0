' Enumerations naming client component kinds, tree view variants, window modes, and where an
' expanded relationship is displayed.
Option Infer On
Option Strict On
Option Explicit On

Imports SPF.Client.Configuration

Namespace Forms
    Public Enum SPFComponentType
        AttWorkflow
        Details
        DragDrop
        FormDisplay
        Inbox
        ListView
        QueryEdit
        TreeView
        TreeViewMethodsOnly
        UpdWorkflow
        ViewWorkflow
        ''' <summary>
        ''' None is declared last, so its implicit value is 11.
        ''' </summary>
        None
    End Enum

    Public Enum SPFTreeViewType
        TreeView = 1
        NewItemsTreeView = 2
    End Enum

    Public Enum SPFWindowMode
        Open = 0
        Frame = 1
    End Enum

    ''' <summary>
    ''' Values start at 1, so zero matches no member.
    ''' </summary>
    Public Enum SPFExpandRelType
        NewWindow = 1
        TreeView = 2
        NewItemsView = 3
        SmartTreeListView = 4
    End Enum

End Namespace

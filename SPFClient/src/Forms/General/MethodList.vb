' A dialog that lists methods for the user to pick one. The caller passes a dictionary to
' DisplayData, which fills one row per entry and keeps each entry's method interface in the row's
' Tag. After the dialog closes with OK, SelectedMethod returns the Tag of the chosen row. Close
' gives Cancel and leaves the selection unchanged.
Imports System.Windows.Forms
Imports SPF.Client.Schema.Collection
Imports SPF.Client.Schema.Interface
Imports SPF.Def
Imports SPF.Client.Resources
Namespace Forms.General
Partial Public Class MethodList
    Inherits BaseForm
    Private mobjMethod As ISPFMethod

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' Replaces the designer captions with localized resource strings and sets the help topic.
    ''' </summary>
    Public Sub New(ByVal pobjspfwindowsclient As SPFWindowsClient)
        MyBase.New(pobjspfwindowsclient)
        InitializeComponent()

        cmdClose.Text = SPFResources.GetString(ResourceStringId.spfres_CLOSE)
        cmdOK.Text = SPFResources.GetString(ResourceStringId.spfres_OK)
        ListView1.Columns(0).Text = SPFResources.GetString(ResourceStringId.spfres_FIELDNAME)
        lblTitle.Text = SPFResources.GetString(ResourceStringId.IDS_ListEdit)
        Me.HelpTopicID = 918110


    End Sub

    Public Property SelectedMethod() As ISPFMethod
        Get
            Return mobjMethod
        End Get
        Set(ByVal Value As ISPFMethod)
            mobjMethod = Value
        End Set
    End Property

    Public Sub DisplayData(ByVal pobjMethods As IObjectDictionary)
        Dim pobjMethodLV As ListViewItem
        Dim pobjMethod As ISPFMethod
        Dim pobjEnumerator As IObjectEnumerator

        ' Clearing first means a repeated call replaces the rows rather than appending to them.
        ListView1.Items.Clear()

        pobjEnumerator = pobjMethods.GetEnumerator

        Do While pobjEnumerator.MoveNext
            ' The row text comes from the entry's GUIDisplayAs, while the Tag holds its ISPFMethod
            ' interface for cmdOK_Click to return.
            pobjMethod = pobjEnumerator.Value.Interfaces("ISPFMethod")
            pobjMethodLV = ListView1.Items.Add(pobjEnumerator.Value.GUIDisplayAs)
            pobjMethodLV.Tag = pobjMethod
        Loop

        pobjEnumerator = Nothing

        ' Preselecting the first row gives OK something to fall back on when no row has focus. An
        ' empty list leaves nothing selected.
        If ListView1.Items.Count > 0 Then
            ListView1.Items(0).Selected = True
        End If
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Try
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Catch ex As Exception
            ExceptionDialog.ShowException(ex, Me.SPFWindowsClient)
        End Try
    End Sub

    ''' <summary>
    ''' The button's designer result of Cancel is applied before this handler runs, so setting OK
    ''' last means any failure, such as no row in an empty list, leaves the result at
    ''' Cancel.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            Me.Hide()

            ' The focused row wins over the selection, because SelectedItems(0) is only read when
            ' no row has focus.
            Dim objItem As ListViewItem = ListView1.FocusedItem
            If objItem Is Nothing Then objItem = ListView1.SelectedItems(0)
            mobjMethod = objItem.Tag
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            ExceptionDialog.ShowException(ex, Me.SPFWindowsClient)

        End Try
    End Sub

End Class
End Namespace

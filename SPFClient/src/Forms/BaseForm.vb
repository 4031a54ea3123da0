' Base Windows form that other forms inherit. It turns on key preview and sets its accessible role
' when built, and answers Help requests. A help request looks up the string for HelpTopicID in
' SPFResources and opens the help file named by the client's HelpNameSpace, either at that topic
' or at the table of contents.
Imports SPF.Client.Resources

Namespace Forms
    ''' <summary>
    ''' Summary of BaseForm.
    ''' </summary>
    Public Class BaseForm

        Private mobjSPFWindowsClient As SPFWindowsClient
        ''' <summary>
        ''' Zero means no topic, so help opens at the table of contents.
        ''' </summary>
        Private mintHelpTopicID As Integer = 0

#Region "Create/Destroy"
        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call
            Initialise()

        End Sub

        ''' <summary>
        ''' Me.New() runs InitializeComponent and Initialise first. The parameterless constructor
        ''' leaves the client Nothing until the property is set.
        ''' </summary>
        Public Sub New(ByRef pobjSPFWindowsClient As SPFWindowsClient)
            Me.New()
            mobjSPFWindowsClient = pobjSPFWindowsClient
        End Sub

        ''' <summary>
        ''' Initialisation.
        ''' </summary>
        Private Sub Initialise()
            ' With KeyPreview on, the form gets key events before the focused control does.
            Me.KeyPreview = True
            Me.AccessibleRole = System.Windows.Forms.AccessibleRole.Pane
        End Sub

#End Region

#Region "Methods"

        Protected Sub BaseForm_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
            Try

                Dim strHelpString As String
                strHelpString = ""
                If Not mintHelpTopicID = 0 Then
                    strHelpString = SPFResources.GetString(mintHelpTopicID)
                End If

                ' Without a client, or with an empty HelpNameSpace, no help is shown, but the
                ' event is still marked handled.
                If Not mobjSPFWindowsClient Is Nothing AndAlso
                        Not mobjSPFWindowsClient.HelpNameSpace = "" Then
                    If Not strHelpString = "" Then
                        System.Windows.Forms.Help.ShowHelp(Me, mobjSPFWindowsClient.HelpNameSpace, System.Windows.Forms.HelpNavigator.Topic, strHelpString)
                    Else
                        System.Windows.Forms.Help.ShowHelp(Me, mobjSPFWindowsClient.HelpNameSpace, System.Windows.Forms.HelpNavigator.TableOfContents)
                    End If
                End If

            Catch ex As System.Exception
                ' Any error is shown in a dialog instead of being passed up to the caller.
                Call ExceptionDialog.ShowException(ex, mobjSPFWindowsClient)
            End Try
            ' Setting Handled stops the help request from bubbling up to parent controls, whether
            ' or not help opened.
            hlpevent.Handled = True
        End Sub

#End Region 'Methods

#Region "Public Properties"

        Public Property SPFWindowsClient() As SPFWindowsClient
            Get
                Return mobjSPFWindowsClient
            End Get
            Set(ByVal Value As SPFWindowsClient)
                mobjSPFWindowsClient = Value
            End Set
        End Property

        Public Property HelpTopicID As Integer
            Get
                Return mintHelpTopicID
            End Get
            Set(value As Integer)
                mintHelpTopicID = value
            End Set
        End Property


#End Region 'Public Properties

    End Class
End Namespace

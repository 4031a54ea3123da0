Imports SPF.Client.Schema.Model
Namespace Schema.Interface

    ''' <summary>
    ''' ISPFFileType
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ISPFFileType
        Inherits InterfaceBase

        ''' <summary>
        ''' The interface name passed to the base is the one every property below is looked up
        ''' under.
        ''' </summary>
        Public Sub New(pobjParent As ClassBase)
            MyBase.New("ISPFFileType", pobjParent)
        End Sub


        ''' <summary>
        ''' InitializeProperties
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub OnInitialiseProperties()

        End Sub

        ''' <summary>
        ''' Gets the ISPFFileType.SPFDefaultApplication property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFDefaultApplication As String
            Get
                ' String properties are read through GetPropertyDisplayString but written directly
                ' with SetValue. Reads therefore return the display form rather than the stored
                ' value itself.
                Return GetPropertyDisplayString("SPFDefaultApplication")
            End Get
            Set(value As String)
                Me.Properties("SPFDefaultApplication").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' Gets the ISPFFileType.SPFFileFilterName property value scoped By Object Level Value
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property SPFFileFilterName As String
            Get
                Return GetPropertyDisplayString("SPFFileFilterName")
            End Get
            Set(value As String)
                Me.Properties("SPFFileFilterName").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the ISPFFileType.SPFFileExtension property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.String</value>
        ''' <remarks></remarks>
        Public Property SPFFileExtension As String
            Get
                ' ISPFTEFSchemaFile tests this value with Contains(".cmf") to decide whether to
                ' start the schema editor. The stored text therefore decides whether that launch
                ' happens.
                Return GetPropertyDisplayString("SPFFileExtension")
            End Get
            Set(value As String)
                Me.Properties("SPFFileExtension").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the ISPFFileType.SPFConvertForNavigation property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.Boolean</value>
        ''' <remarks></remarks>
        Public Property SPFConvertForNavigation As Boolean
            Get
                ' Boolean flags are read through ToBoolean on the property. This applies to the
                ' four flags that follow in the same way.
                Return Me.Properties("SPFConvertForNavigation").ToBoolean
            End Get
            Set(value As Boolean)
                Me.Properties("SPFConvertForNavigation").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' Gets the ISPFFileType.SPFFileCheckOutWithMaster property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.Boolean</value>
        ''' <remarks></remarks>
        Public Property SPFFileCheckOutWithMaster As Boolean
            Get
                Return Me.Properties("SPFFileCheckOutWithMaster").ToBoolean
            End Get
            Set(value As Boolean)
                Me.Properties("SPFFileCheckOutWithMaster").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' Gets the ISPFFileType.SPFFileCheckInWithMaster property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.Boolean</value>
        ''' <remarks></remarks>
        Public Property SPFFileCheckInWithMaster As Boolean
            Get
                Return Me.Properties("SPFFileCheckInWithMaster").ToBoolean
            End Get
            Set(value As Boolean)
                Me.Properties("SPFFileCheckInWithMaster").SetValue(value)
            End Set
        End Property


        ''' <summary>
        ''' Gets the ISPFFileType.SPFFileEditable property value scoped By Object Level Value
        ''' </summary>
        ''' <value>System.Boolean</value>
        ''' <remarks></remarks>
        Public Property SPFFileEditable As Boolean
            Get
                Return Me.Properties("SPFFileEditable").ToBoolean
            End Get
            Set(value As Boolean)
                Me.Properties("SPFFileEditable").SetValue(value)
            End Set
        End Property

        ''' <summary>
        ''' ISPFFileType:SPFFileViewable.
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <remarks></remarks>
        Public Property SPFFileViewable As Boolean
            Get
                Return Me.Properties("SPFFileViewable").ToBoolean
            End Get
            Set(value As Boolean)
                Me.Properties("SPFFileViewable").SetValue(value)
            End Set
        End Property


    End Class
End Namespace

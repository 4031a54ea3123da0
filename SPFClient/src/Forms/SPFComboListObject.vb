' Holds one combo-box entry: a value, the text meant for display and an associated IObject, all
' set once by the constructor and exposed only through read-only properties.
Option Explicit On 
Imports System.Windows.Forms

Namespace Forms
    ''' <summary>
    ''' Represents an SPFComboBox linked structure.
    ''' </summary>
    Public Class SPFComboListObject
        Private mstrDisplayAs As String
        Private mstrValue As String
        ''' <summary>
        ''' Stored as given, with no check for Nothing.
        ''' </summary>
        Private mobjIObject As Schema.Interface.IObject

        Public ReadOnly Property DisplayAs As String
            Get
                Return mstrDisplayAs
            End Get
        End Property

        Public ReadOnly Property Value As String
            Get
                Return mstrValue
            End Get
        End Property

        Public ReadOnly Property IObject As Schema.Interface.IObject
            Get
                Return mobjIObject
            End Get
        End Property

        Public Sub New(ByVal pstrValue As String,
                      ByVal pstrDisplayAs As String,
                      ByVal pobjIObject As Schema.Interface.IObject)

            mstrValue = pstrValue
            mstrDisplayAs = pstrDisplayAs
            mobjIObject = pobjIObject

        End Sub


        ''' <summary>
        ''' Returns the value, not DisplayAs, so a ComboBox that shows items through ToString (no
        ''' DisplayMember set) lists the value; setting DisplayMember to "DisplayAs" shows the
        ''' display text instead.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return mstrValue
        End Function
    End Class

End Namespace

' Holds one group of a preview result, grouped by class definition. It carries a count of matched
' objects, the matched result text and the ClassDef, all serialized as data members.
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization

Namespace SPF.Common.FTR.Contracts.Types
    ''' <summary>
    ''' A class containing the content of the preview result group by ClassDef
    ''' </summary>
    <DataContract()> _
    Public Class FTRPreviewResult
        ''' <summary>
        ''' Declared as Long despite its int prefix, so Count carries 64-bit values.
        ''' </summary>
        Private mintCount As Long
        Private mstrMatchedResult As String
        Private mstrClassDef As String

        ''' <summary>Count of the matched objects</summary>
        <DataMember()> _
        Public Property Count() As Long
            Get
                Return mintCount
            End Get
            Set(ByVal pintCount As Long)
                mintCount = pintCount
            End Set
        End Property

        ''' <summary>The result of the preview</summary>
        <DataMember()> _
        Public Property MatchedResult() As String
            Get
                Return mstrMatchedResult
            End Get
            Set(ByVal pstrMatchedResult As String)
                mstrMatchedResult = pstrMatchedResult
            End Set
        End Property

        ''' <summary>
        ''' The class has no constructor, so every field keeps its default until set: Nothing for
        ''' the two strings and zero for Count.
        ''' </summary>
        <DataMember()> _
        Public Property ClassDef() As String
            Get
                Return mstrClassDef
            End Get
            Set(ByVal pstrClassDef As String)
                mstrClassDef = pstrClassDef
            End Set
        End Property
    End Class
End Namespace

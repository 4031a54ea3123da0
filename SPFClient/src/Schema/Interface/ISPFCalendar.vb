' Gives a calendar object access to its calendar years and their date patterns. GetCalendarYears
' follows the SPFCalendarCalendarYear relationships from this object to the objects at their other
' end. GetDatePatternsNodeList turns each of those objects into a PATTERNS element carrying its
' year and pattern, and returns them as a node list.
Imports System.Xml

Namespace Schema.Interface

    Public Class ISPFCalendar
        Inherits Schema.Model.InterfaceBase

        Public Sub New(ByVal pobjParent As Model.ClassBase)

            MyBase.New("ISPFCalendar", pobjParent)

        End Sub

        Protected Overrides Sub OnInitialiseProperties()

        End Sub

        Public Function GetCalendarYears() As SPF.Client.Schema.Collection.IObjectDictionary

            Return Me.IObject.GetEnd1Relationships.GetRels("SPFCalendarCalendarYear", True).GetEnd2s

        End Function


        Public Function GetDatePatternsNodeList() As System.Xml.XmlNodeList
            Dim lcolCalendarYears As Collection.IObjectDictionary
            Dim lxmlDoc As XmlDocument, lobjCalendarYear As Schema.Interface.IObject
            Dim lstrPattern As String, lstrYear As String
            Dim lxmlElem As XmlElement, lxmlPatterns As XmlElement
            Dim lenmObject As SPF.Client.Schema.Collection.IObjectEnumerator

            lcolCalendarYears = GetCalendarYears()

            ' With no calendar years the method returns Nothing rather than an empty list, so
            ' callers must check for it.
            If lcolCalendarYears.Count = 0 Then
                Return Nothing
            End If

            lxmlDoc = New XmlDocument

            lxmlPatterns = lxmlDoc.CreateElement("ROOT")
            lxmlDoc.AppendChild(lxmlPatterns)

            lenmObject = lcolCalendarYears.GetEnumerator
            While lenmObject.MoveNext

                ' Entries that are not IObject are skipped, so the list can come back empty even
                ' when Count is above zero.
                If TypeOf (lenmObject.Value) Is SPF.Client.Schema.Interface.IObject Then
                    lobjCalendarYear = CType(lenmObject.Value, SPF.Client.Schema.Interface.IObject)

                    lstrPattern = lobjCalendarYear.Interfaces("ISPFCalendarYear").Properties("SPFCalendarPattern").ToString
                    lstrYear = lobjCalendarYear.Interfaces("ISPFCalendarYear").Properties("SPFYear").ToString

                    lxmlElem = lxmlDoc.CreateElement("PATTERNS")
                    lxmlElem.SetAttribute("Year", lstrYear)
                    lxmlElem.SetAttribute("Patt", lstrPattern)

                    lxmlPatterns.AppendChild(lxmlElem)

                End If
            End While
            lenmObject = Nothing

            ' The nodes stay attached under ROOT in the new document, and each carries Year and
            ' Patt as strings.
            Return lxmlDoc.SelectNodes("//PATTERNS")

        End Function

    End Class

End Namespace

Imports System.Xml
Imports Pelrenor.PPM.Common.Model.Classes

Public Class PPMDTOTests

    <Fact>
    Public Sub ObjectsAndRelationshipsAreReadFromXml()
        Dim lobjDoc As New XmlDocument()
        lobjDoc.LoadXml("<Container>" &
            "<Part><IObject UID=""P1"" OBID=""O1"" Name=""Shaft""/><IPart PartNo=""42""/></Part>" &
            "<Rel><IObject UID=""R1"" OBID=""O2""/><IRel UID1=""P1"" UID2=""P1"" DefUID=""PartPart"" OrderValue=""1""/></Rel>" &
            "</Container>")
        ' ToPPMDTOCollection reads each child of the container element; the Part element is
        ' expected back as a PPMDTOObject and the Rel element as a PPMDTORel.
        Dim lcolItems = lobjDoc.DocumentElement.ToPPMDTOCollection()
        Dim lobjPart = lcolItems.OfType(Of PPMDTOObject)().Single(Function(o) o.ClassDefUID = "Part")
        Assert.Equal("P1", lobjPart.UID)
        ' A value is looked up by interface element name and then attribute name, so IPart and
        ' PartNo give the string 42.
        Assert.Equal("42", lobjPart.GetPropertyValue("IPart", "PartNo"))
        Dim lobjRel = lcolItems.OfType(Of PPMDTORel)().Single()
        Assert.Equal("PartPart", lobjRel.DefUID)
        Assert.Equal("P1", lobjRel.UID1)
    End Sub

End Class

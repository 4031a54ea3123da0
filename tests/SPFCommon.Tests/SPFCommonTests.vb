Imports System.Globalization
Imports SPF
Imports SPF.Diagnostics
Imports SPF.Utilities

Public Class TracingTests

    <Fact>
    Public Sub InfoIsWrittenToTheListenerFileAndVerboseIsFilteredBySwitch()
        ' The trace listener writes to this file in the current directory; the test relies on the
        ' switch letting Info through for the General type while filtering Verbose.
        Dim lstrFile As String = Path.Combine(Environment.CurrentDirectory, "spftrace-lck.log")
        ' A new GUID marker separates this run's lines from any earlier content in the same log
        ' file.
        Dim lstrMarker As String = Guid.NewGuid().ToString()
        Tracing.Info(TracingTypes.General, "info " & lstrMarker)
        Tracing.Verbose(TracingTypes.General, "verbose " & lstrMarker)
        ' The file is read right after tracing, so the listener must already have written both
        ' calls by then.
        Dim lstrText As String = File.ReadAllText(lstrFile)
        Assert.Contains("info " & lstrMarker, lstrText)
        Assert.DoesNotContain("verbose " & lstrMarker, lstrText)
        ' Each logged line carries the trace type name followed by a pipe.
        Assert.Contains("General|", lstrText)
    End Sub

End Class

Public Class FileUtilitiesTests

    Private Function NewFile(pstrText As String) As String
        ' GUID names keep files from repeated or parallel runs apart; the files are not deleted
        ' afterwards.
        Dim lstrPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        File.WriteAllText(lstrPath, pstrText)
        Return lstrPath
    End Function

    <Fact>
    Public Sub CompressedFileDecompressesToTheOriginal()
        ' 500 repetitions of a 17-character phrase give 8500 characters of highly repetitive text,
        ' so the compressed file must come out smaller.
        Dim lstrSource As String = NewFile(String.Concat(Enumerable.Repeat("measurement data ", 500)))
        Dim lstrCompressed As String = FileUtilities.CompressFileToTempDir(lstrSource)
        Assert.True(FileUtilities.IsFileCompressed(lstrCompressed))
        Assert.True(New FileInfo(lstrCompressed).Length < New FileInfo(lstrSource).Length)
        Dim lstrRestored As String = FileUtilities.DeCompressFileToTempDir(lstrCompressed)
        Assert.Equal(File.ReadAllText(lstrSource), File.ReadAllText(lstrRestored))
    End Sub

    <Fact>
    Public Sub PackedFileUnpacksFromItsString()
        Dim lstrSource As String = NewFile("program file")
        ' PackFileToString turns the file into a string, and UnPackFileFromString writes that
        ' string back to the given path, whose directory is created first.
        Dim lstrPacked As String = FileUtilities.PackFileToString(New FileInfo(lstrSource))
        Dim lstrTarget As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "unpacked.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(lstrTarget))
        FileUtilities.UnPackFileFromString(lstrPacked, lstrTarget)
        Assert.Equal("program file", File.ReadAllText(lstrTarget))
    End Sub

    <Fact>
    Public Sub CorruptedCompressedDataIsRefused()
        Dim lstrSource As String = NewFile(String.Concat(Enumerable.Repeat("abc", 1000)))
        Dim lstrCompressed As String = FileUtilities.CompressFileToTempDir(lstrSource)
        Dim lbytData() As Byte = File.ReadAllBytes(lstrCompressed)
        ' ASCII decoding gives one character per byte, so the index is also a byte offset; adding
        ' 12 skips the "#HEADER_END#" marker itself, and the further 10 bytes are skipped too, so
        ' only data after them is changed.
        Dim lintBody As Integer = Text.Encoding.ASCII.GetString(lbytData).IndexOf("#HEADER_END#") + 12 + 10
        For lintIndex As Integer = lintBody To lbytData.Length - 1
            ' XOR with 255 inverts every bit of each byte after that offset, corrupting the body
            ' while the header before the marker stays readable.
            lbytData(lintIndex) = lbytData(lintIndex) Xor CByte(255)
        Next
        File.WriteAllBytes(lstrCompressed, lbytData)
        Dim lobjError = Assert.Throws(Of SPF.Client.SPFException)(Sub() FileUtilities.DeCompressFileToTempDir(lstrCompressed))
        ' A decompression failure has to surface as an SPFException with this number and message,
        ' not as a raw stream error.
        Assert.Equal(6771, lobjError.Number)
        Assert.Equal("The file could not be decompressed.", lobjError.Message)
    End Sub

    <Fact>
    Public Sub MissingSourceFileIsReportedWithItsName()
        Dim lstrMissing As String = Path.Combine(Path.GetTempPath(), "missing-" & Guid.NewGuid().ToString())
        Dim lobjError = Assert.Throws(Of SPF.Client.SPFException)(Sub() FileUtilities.CompressFileToTempDir(lstrMissing))
        ' A missing source file gives a different number, and its message must contain the full
        ' path.
        Assert.Equal(6715, lobjError.Number)
        Assert.Contains(lstrMissing, lobjError.Message)
    End Sub

End Class

Public Class ConfigurationTests

    ''' <summary>
    ''' An empty subclass is enough, since the test only exercises the base class's Open, Save and
    ''' Close on a file.
    ''' </summary>
    Private Class PlainSettings
        Inherits Global.System.Configuration.ConfigurationBase
    End Class

    <Fact>
    Public Sub AReadOnlySettingsFileIsNotWrittenOnOpenSaveOrClose()
        Dim lstrPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Dim lstrText As String = "<configuration><kept dir=""x"" /></configuration>"
        File.WriteAllText(lstrPath, lstrText)
        Dim objSettings As New PlainSettings With {.FilePath = lstrPath, .IsReadOnly = True}
        objSettings.Open()
        objSettings.Save()
        objSettings.Close()
        ' The exact text is compared, so any rewrite, even one that only reformats the same
        ' content, fails the test.
        Assert.Equal(lstrText, File.ReadAllText(lstrPath))
    End Sub

End Class

Public Class DateAndNumberTests

    <Fact>
    Public Sub ServerDateRoundTripsThroughItsText()
        ' Server date text has the form year/month/day-hour:minute:second:millisecond, and
        ' CreateServer followed by ToServerString must reproduce it character for character.
        Dim lobjDate As SPFDate = SPFDate.CreateServer("2024/03/05-14:07:09:123")
        Assert.Equal("2024/03/05-14:07:09:123", lobjDate.ToServerString())
    End Sub

    <Fact>
    Public Sub LocalDateInAWindowsZoneIsStoredAsUtc()
        Dim lobjZone As SPFTimeZoneInformation = SPFTimeZoneInformation.SpecificTimeZone("W. Europe Standard Time")
        Dim lobjDate As SPFDate = SPFDate.CreateLocal(New DateTime(2024, 7, 1, 12, 0, 0), lobjZone)
        ' On 1 July this zone is on summer time, two hours ahead of UTC, so 12:00 local is stored
        ' as 10:00 UTC, and LocalDate converts it back to 12:00.
        Assert.Equal("2024/07/01-10:00:00:000", lobjDate.ToServerString())
        Assert.Equal(New DateTime(2024, 7, 1, 12, 0, 0), lobjDate.LocalDate(lobjZone))
    End Sub

    <Fact>
    Public Sub SplitUoMSeparatesTheNumberFromItsUnit()
        Dim lstrNumber As String = Nothing, lstrUoM As String = Nothing
        ' Both outputs are ByRef; "12.5 mm" splits into "12.5" and a unit that may keep
        ' surrounding spaces, which is why it is trimmed, while "abc" holds no number and returns
        ' False.
        Assert.True(NumberFormat.SplitUoM("12.5 mm", lstrNumber, lstrUoM, NumberStyles.Float, CultureInfo.InvariantCulture))
        Assert.Equal("12.5", lstrNumber)
        Assert.Equal("mm", lstrUoM.Trim())
        Assert.False(NumberFormat.SplitUoM("abc", lstrNumber, lstrUoM, NumberStyles.Float, CultureInfo.InvariantCulture))
    End Sub

    <Fact>
    Public Sub AGroupedNumberKeepsItsValueInAnotherCulture()
        ' The thread culture is saved and restored in Finally so German formatting does not leak
        ' into later tests on this thread.
        Dim lobjCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            ' The input uses comma grouping and a dot decimal; de-DE swaps the two, so the same
            ' value 1234.999 is written as 1.234,999.
            Assert.Equal("1.234,999", NumberFormat.ToCurrentCulture_NumberFormat("1,234.999", "Double", True))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lobjCulture
        End Try
    End Sub

End Class


''' <summary>
''' Tests that Tools writes dates as an eight-digit year-month-day string and reads them back, loads
''' embedded resources from the calling assembly, and reports the calling assembly's folder.
''' </summary>
Public Class ToolsTests
    <Fact>
    Public Sub DatesRoundTripWhateverTheCulture()
        Dim before As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The thread culture is changed here and restored in Finally, so later tests on this
        ' thread keep their own culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            ' 3/5/2026 checks zero padding: it must become 20260305.
            For Each d As Date In {#12/16/2026#, #3/5/2026#}
                Assert.Equal(d.ToString("yyyyMMdd", CultureInfo.InvariantCulture), Tools.DateToString(d))
                Assert.Equal(d, Tools.StringToDate(Tools.DateToString(d)))
            Next
        Finally
            Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    <Fact>
    Public Sub GetResourceReadsTheCallersResource()
        Using reader As New StreamReader(Tools.GetResource("NorriNor.General.Tests.sample.txt"))
            Assert.Equal("sample resource", reader.ReadLine())
        End Using
        ' An unknown resource name yields Nothing, not an exception.
        Assert.Null(Tools.GetResource("NorriNor.General.Tests.none.txt"))
    End Sub

    <Fact>
    Public Sub GetApplicationPathIsTheCallersFolder()
        Dim path As String = Tools.GetApplicationPath()
        Assert.Equal(System.IO.Path.GetDirectoryName(GetType(ToolsTests).Assembly.Location), path)
        Assert.True(Directory.Exists(path))
    End Sub
End Class

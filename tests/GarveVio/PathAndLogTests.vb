Imports GarveVio
Imports GarveVio.AltaVel

''' <summary>GarveVio's path helpers (with /-style paths, as on this machine) and its logger.</summary>
Public Class PathAndLogTests

    <Fact>
    Public Sub PathHelpers_ConvertBetweenRelativeAndRooted()
        Assert.True(FileFunctions.IsPathRelative("model.xlsx"))
        Assert.False(FileFunctions.IsPathRelative("/data/proj/model.xlsx"))
        ' Nothing is not counted as relative, so a missing path never gets joined to a base
        ' folder.
        Assert.False(FileFunctions.IsPathRelative(Nothing))
        ' The relative result starts with "./". The base ends in "/", so it is taken as the folder
        ' itself.
        Assert.Equal("./sub/a.xlsx", FileFunctions.ConvertToRelativePath("/data/proj/sub/a.xlsx", "/data/proj/"))
        ' The base here is a file, so paths are measured from its folder /data/proj: one step up
        ' to /data, then down into other, giving "./../other/a.xlsx".
        Assert.Equal("./../other/a.xlsx", FileFunctions.ConvertToRelativePath("/data/other/a.xlsx", "/data/proj/t.pptx"))
        Assert.Equal("/data/proj/a.xlsx", FileFunctions.ConvertToAbsolutePath("a.xlsx", "/data/proj/"))
        Assert.Equal("/data/proj/out/a.pptx", FileFunctions.GetRootedFilePath("/data/proj", "out/a.pptx"))
        ' A rooted second path comes back unchanged. The root is only joined in front of a
        ' relative one, as in the line above.
        Assert.Equal("/tmp/a.pptx", FileFunctions.GetRootedFilePath("/data/proj", "/tmp/a.pptx"))
    End Sub

    <Fact>
    Public Sub HSLogger_CountsErrorsUntilReset()
        Dim log As New HSLogger(log4net.LogManager.GetLogger(GetType(PathAndLogTests)))
        ' Only Error entries are counted. The warning between the two errors leaves the count at
        ' 2, and an error counts the same with or without an exception.
        log.Log(New LogEntry(LoggingEventType.Error, "first", New InvalidOperationException()))
        log.Log(New LogEntry(LoggingEventType.Warning, "not counted"))
        log.Log(New LogEntry(LoggingEventType.Error, "second"))
        Assert.Equal(2, log.ErrorCount)
        log.ResetCounters()
        Assert.Equal(0, log.ErrorCount)
    End Sub
End Class

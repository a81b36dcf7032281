Public Class LogTests
    Inherits TestHost

    <Fact>
    Public Sub LogWritesToTheEventLogNamedEventLogName()
        Dim common As New Global.Common.Common()
        common.Log("Test", "written to the event log", EventLogEntryType.Warning)
        Dim entry As EventLogEntry = NewestEntry()
        Assert.Equal("EDKB10", entry.Source)
        Assert.Equal(EventLogEntryType.Warning, entry.EntryType)
        Assert.Equal("written to the event log", entry.Message)
    End Sub

    <Fact>
    Public Sub LogOfAnExceptionWritesItsMessageAsAnError()
        Dim common As New Global.Common.Common()
        common.Log(New InvalidOperationException("the exception's message"))
        Dim entry As EventLogEntry = NewestEntry()
        Assert.Equal(EventLogEntryType.Error, entry.EntryType)
        Assert.Equal("the exception's message", entry.Message)
    End Sub

    <Fact>
    Public Sub LogFallsBackToTheServiceSourceWhenTheDatabaseCannotBeReached()
        Dim common As New Global.Common.Common()
        common.Log("Test", "not stored", EventLogEntryType.Information, Global.Common.Common.LogTarget.Database)
        Dim entry As EventLogEntry = NewestEntry()
        Assert.Equal("Service", entry.Source)
        Assert.Equal(EventLogEntryType.Error, entry.EntryType)
        Assert.StartsWith("EXCEPTION ON Common.Log: ", entry.Message)
    End Sub
End Class

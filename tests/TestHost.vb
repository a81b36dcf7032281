' Tests change the data files in the output folder and share the event log and port 1433.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes the test process look like a program's own start to Common and Settings: vstest under
''' Mono gives the test AppDomain a base directory without the trailing "/" that a program's
''' domain has, and the library appends file names to it. The event log goes to files.
''' </summary>
Public MustInherit Class TestHost
    Protected Shared ReadOnly Folder As String

    Shared Sub New()
        Dim setup As Object = GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        Folder = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
        setup.ApplicationBase = Folder
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Folder & "eventlog")
    End Sub

    ''' <summary>The newest entry of the log that Common writes to.</summary>
    Protected Shared Function NewestEntry() As EventLogEntry
        Dim entries As EventLogEntryCollection = New EventLog("EDKB10").Entries
        Return entries(entries.Count - 1)
    End Function
End Class

' The library's short example: runs every job on inputs from the command line.
' Usage: Example.exe source message receiver subject body settingName xpath value
Module Program
    Sub Main(ByVal args As String())
        Dim common As Global.Common.Common = Nothing
        Dim settings As Global.Common.Settings = Nothing
        Run("Load the configuration",
            Sub()
                common = New Global.Common.Common()
                Console.WriteLine("StartJobInterval={0} ms, WatchJobInterval={1} ms, MaximalStartDuration={2} min, DSN={3}, EventLogName={4}, MailServer={5}, MailFrom={6}, MaxStarterNotifications={7}, MaxWatcherNotifications={8}",
                    common.StartJobInterval, common.WatchJobInterval, common.MaximalStartDuration, common.DSN, common.EventLogName,
                    common.MailServer, common.MailFrom, common.MaxStarterNotifications, common.MaxWatcherNotifications)
            End Sub)
        Run("Log to the event log", Sub() common.Log(args(0), args(1), EventLogEntryType.Information, Global.Common.Common.LogTarget.SystemEventLog))
        Run("Log to the database", Sub() common.Log(args(0), args(1), EventLogEntryType.Warning, Global.Common.Common.LogTarget.Database))
        Run("Log an exception",
            Sub()
                Try
                    Throw New InvalidOperationException(args(1))
                Catch ex As Exception
                    common.Log(ex)
                End Try
            End Sub)
        Run("Send a mail", Sub() common.SendMail(args(2), args(3), args(4)))
        Run("Read a setting",
            Sub()
                settings = New Global.Common.Settings()
                Console.WriteLine(args(5) & " = " & settings.GetSettingValue(args(5)))
            End Sub)
        Run("Write a setting",
            Sub()
                settings.SetSettingsValue(args(6), args(7))
                Console.WriteLine(args(5) & " = " & New Global.Common.Settings().GetSettingValue(args(5)))
            End Sub)
        Run("The decrypted DSN", Sub() Console.WriteLine(settings.GetDecryptedDSN()))
    End Sub

    ' Runs one job and prints its result, or its message where it throws.
    Private Sub Run(ByVal job As String, ByVal action As Action)
        Console.WriteLine("== " & job)
        Try
            action()
            Console.WriteLine("done")
        Catch ex As Exception
            Console.WriteLine("failed: " & ex.Message)
        End Try
    End Sub
End Module

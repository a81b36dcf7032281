Public Class ConfigurationTests
    Inherits TestHost

    Private Const ShippedDSN As String = "Data Source=localhost,1433;Initial Catalog=BMS;User ID=sa;Password=sa"

    <Fact>
    Public Sub NewCommonLoadsTheConfiguration()
        Dim common As New Global.Common.Common()
        Assert.Equal(60000, common.StartJobInterval)
        Assert.Equal(300000, common.WatchJobInterval)
        Assert.Equal(30, common.MaximalStartDuration)
        Assert.Equal(ShippedDSN, common.DSN)
        Assert.Equal("EDKB10", common.EventLogName)
        Assert.Equal("localhost", common.MailServer)
        Assert.Equal("edkb10@localhost", common.MailFrom)
        Assert.Equal("3", common.MaxStarterNotifications)
        Assert.Equal("3", common.MaxWatcherNotifications)
    End Sub

    <Theory>
    <InlineData("<StartJobInterval>1</StartJobInterval>", "")>
    <InlineData("<MaxWatcherNotifications>3", "<MaxWatcherNotifications>three")>
    Public Sub NewCommonThrowsOnAMissingNodeOrANonNumericValue(ByVal shipped As String, ByVal broken As String)
        Dim path As String = Folder & "bms_settings.xml"
        Dim original As String = File.ReadAllText(path)
        Try
            File.WriteAllText(path, original.Replace(shipped, broken))
            Assert.ThrowsAny(Of Exception)(Function() New Global.Common.Common())
        Finally
            File.WriteAllText(path, original)
        End Try
    End Sub

    <Fact>
    Public Sub GetSettingValueReadsSettingsXmlAndGivesEmptyForAMissingSetting()
        Dim settings As New Global.Common.Settings()
        Assert.Equal("1", settings.GetSettingValue("Example"))
        Assert.Equal("", settings.GetSettingValue("Missing"))
    End Sub

    <Fact>
    Public Sub SetSettingsValueRewritesSettingsXmlAndLeavesItOnAnUnmatchedXPath()
        Dim path As String = Folder & "settings.xml"
        Dim original As String = File.ReadAllText(path)
        Try
            Call New Global.Common.Settings().SetSettingsValue("/settings/Example", "2")
            Assert.Equal("2", New Global.Common.Settings().GetSettingValue("Example"))
            Dim written As String = File.ReadAllText(path)
            Assert.ThrowsAny(Of Exception)(Sub() Call New Global.Common.Settings().SetSettingsValue("/settings/Missing", "3"))
            Assert.Equal(written, File.ReadAllText(path))
        Finally
            File.WriteAllText(path, original)
        End Try
    End Sub

    <Fact>
    Public Sub GetDecryptedDSNDecryptsBmsConnCfg()
        Assert.Equal(ShippedDSN, New Global.Common.Settings().GetDecryptedDSN())
    End Sub
End Class

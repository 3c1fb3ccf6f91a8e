Imports Xunit

Public Class SettingsTests
    <Fact>
    Public Sub SetSettingsHonoursLegacyOccupancyKey()
        Using host As New PluginHost()
            ' With the newer key removed, the legacy update_occupancy value must be copied into
            ' pull_data_manager_occupancy as a Boolean, not as the string "False".
            host.Settings.Remove("pull_data_manager_occupancy")
            host.Start("update_occupancy", "False")
            Assert.Equal(False, host.Settings("pull_data_manager_occupancy"))
        End Using
    End Sub

    <Fact>
    Public Sub GetStatusConnectsOnlyToThisMachine()
        Using host As New PluginHost()
            Dim sErr As String = ""
            Assert.True(host.Start().GetStatus(host.dm, sErr), sErr)
            ' An unreachable host fails the status check, and sErr names the endpoint built from
            ' server_ip, port 8999 and the session path.
            Assert.False(host.Start("server_ip", "nosuchserver.invalid").GetStatus(host.dm, sErr))
            Assert.Equal("Could not connect to service at net.tcp://nosuchserver.invalid:8999/CrossFire/IClientSession", sErr)
        End Using
    End Sub
End Class

Imports Xunit

Public Class NetworkTimeTests

    <Fact>
    Sub NtpServerGivesLocalTime()
        'the NTP server on this machine (tests/chrony.conf) serves this machine's clock
        Assert.InRange(NetworkTime.GetNetworkTime("localhost"), Now.AddSeconds(-5), Now.AddSeconds(5))
        Assert.InRange(New NetworkTime().iGetNetworkTime("localhost"), Now.AddSeconds(-5), Now.AddSeconds(5))
    End Sub

    <Fact>
    Sub UnreachableServersThrowAndTryFallsBack()
        Assert.ThrowsAny(Of Exception)(Function() NetworkTime.GetNetworkTime("no-such-host.invalid"))
        'the author's signed-time servers cannot be reached here
        Assert.ThrowsAny(Of Exception)(Function() NetworkTime.GetNetworkTime())
        Assert.InRange(NetworkTime.TryGetNetworkTime(), Now.AddSeconds(-5), Now.AddSeconds(5))
        Assert.InRange(New NetworkTime().iTryGetNeworkTime(), Now.AddSeconds(-5), Now.AddSeconds(5))
    End Sub

End Class

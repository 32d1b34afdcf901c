Imports System.Threading
Imports Xunit

Public Class ServiceTests

    <Fact>
    Public Sub RunsFromStartUntilKilled()
        ' With a 60-second Period, the service must still be running after three seconds.
        Dim service As Process = ServiceHost.Start(Config(60000, {"admin@localhost"}, Absent))
        Thread.Sleep(3000)
        Assert.False(service.HasExited)
        ServiceHost.Stop(service)
    End Sub

    <Fact>
    Public Sub EndsAtStartWithoutConfig()
        ' A Nothing config writes no config.xml, so the service must exit by itself within ten
        ' seconds.
        Assert.True(ServiceHost.Start(Nothing).WaitForExit(10000))
    End Sub

End Class

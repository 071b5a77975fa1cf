Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class UpdateCheckTests
    ''' <summary>
    ''' The check MainWindow makes, against the update-server stand-in on a free loopback port.
    ''' </summary>
    <Fact>
    Public Sub GetLatestVersionAnswersFromTheServersTable()
        ' Port 0 lets the system choose a free port; the listener is stopped at once so the server
        ' can bind that port.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Dim Table As String = Path.GetTempFileName()
        File.WriteAllText(Table, "uMark Professional=4.2" & vbLf & "Other Product=9.9" & vbLf)
        Dim Service As New UpdateServer.Server(Port, Table)
        Service.Start()
        Try
            Dim Ucheck As New Landaren.CheckUpdates With {.Url = "http://127.0.0.1:" & Port & "/CheckUpdates.asmx"}
            Assert.Equal("4.2", Ucheck.GetLatestVersion("uMark Professional"))
            ' A product missing from the table gives an empty string, not an error.
            Assert.Equal("", Ucheck.GetLatestVersion("uMark Free"))
        Finally
            Service.Stop()
            File.Delete(Table)
        End Try
    End Sub
End Class

''' <summary>
''' Starts the search stand-in from stubs/ for the tests and stops it after; a test may stop and
''' start it again to find the service down.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Const Url As String = "http://127.0.0.1:8091/"
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    Private server As Process

    Public Sub New()
        StartService()
    End Sub

    Public Sub StartService()
        Dim info As New ProcessStartInfo("mono", Path.Combine(Root, "stubs", "bin", "SearchStub.exe") & " 8091")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        server = Process.Start(info)
        server.StandardOutput.ReadLine()
    End Sub

    Public Sub StopService()
        server.Kill()
        server.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopService()
    End Sub
End Class

<CollectionDefinition("stand-in")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandIn)
End Class

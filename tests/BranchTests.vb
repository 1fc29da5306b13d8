Imports Xunit

''' <summary>The window at a branch (InvenID 2) reaches HQ through the ipconnection of shop 1 or through Web.config.</summary>
Public Class BranchTests
    Implements IDisposable

    ''' <summary>
    ''' The values are concatenated into the SQL, so host must not contain a quote. onlineMode is
    ''' stored as property 17, and host as the address of shop 1.
    ''' </summary>
    Private Shared Sub SetHQ(ByVal onlineMode As Integer, ByVal host As String)
        Window.Sql("UPDATE programproperty SET PropertyValue=" & onlineMode & " WHERE PropertyID=17")
        Window.Sql("UPDATE ipconnection SET IPConnection='" & host & "' WHERE ShopID=1")
    End Sub

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards. Each test therefore
    ''' ends with mode 0 and the loopback host restored, whatever it set.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SetHQ(0, "127.0.0.1")
    End Sub

    <Fact>
    Public Sub OnlineModeOpensThroughTheStoredServer()
        SetHQ(1, "127.0.0.1")
        ' Opens at a branch (InvenID 2) and expects the material row read through the stored
        ' server.
        Assert.Contains("<td>Pork</td><td style=""text-align:center;""><span  style=""color:blue;"">10.0000 kg", Window.Open(2, 2, 2).Html)

        ' Counts the database server's current connections. After twelve more opens the count may
        ' grow by at most one, so each open must release its HQ connection.
        Dim connected = Function() CInt(Window.Sql("SELECT COUNT(*) FROM information_schema.PROCESSLIST"))
        Dim before = connected()
        For i As Integer = 1 To 12
            Window.Open(2, 2, 2)
        Next
        Assert.InRange(connected(), 0, before + 1)
    End Sub

    <Fact>
    Public Sub OfflineModeUsesTheServerOfWebConfig()
        ' The .invalid top-level domain is reserved and never resolves. A page that still lists
        ' Pork proves offline mode ignores the stored host.
        SetHQ(0, "hq.invalid")
        Assert.Contains("<td>Pork</td>", Window.Open(2, 2, 2).Html)
    End Sub

    <Fact>
    Public Sub UnreachableHqHidesTheWindowAndClosesIt()
        SetHQ(1, "hq.invalid")
        Dim html = Window.Open(2, 2, 2).Html
        ' With online mode and an unresolvable host, the page shows no dropdowns, only a red
        ' message. Its script sends the opener back to AddReduceStock_New.aspx and closes the
        ' window.
        Assert.DoesNotContain("<select", html)
        Assert.Contains("<span id=""msgResponse"" style=""color:Red;"">Cannot connect to the HQ database</span>", html)
        Assert.Matches("<script type=""text/javascript"">//<!\[CDATA\[\s*window\.parent\.opener\.document\.location\.href='AddReduceStock_New\.aspx[^']*';window\.close\(\);", html)
    End Sub

End Class

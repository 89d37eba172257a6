''' <summary>
''' The connection banner (clsRetry) on the program's own Form1, connected to the SQL Server stand-in.
''' </summary>
Public Class BannerTests
    Implements IDisposable
    Private gServer As New StandIn
    Private gIni As String
    Private gForm As New Form1

    Public Sub New()
        gIni = gServer.WriteSettings()
        ' Showing the form runs Form1_Load, which reads the settings file and opens cCNN, so
        ' WriteSettings must run first.
        gForm.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        gForm.Close()
        File.Delete(gIni)
        gServer.Dispose()
    End Sub

    Private Function Banner() As PictureBox
        ' Single makes the test fail unless the banner is the only PictureBox on the form.
        Return gForm.Controls.OfType(Of PictureBox).Single()
    End Function

    <Fact> Sub Banner_ShownOnCloseAndHiddenOnReconnect()
        ' Closing the connection directly is enough to make the banner appear at once, without any
        ' query.
        cCNN.gCNN.Close()
        Assert.True(Banner.Visible)
        Assert.Equal("Network failure. Waiting for network connection.", Banner.Controls(0).Text)
        ' Polls for up to 20 seconds and pumps messages on each pass, so the form's handlers can
        ' run while the test thread waits.
        Dim lEnd As Date = Now.AddSeconds(20)
        Do While Banner.Visible And Now < lEnd
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Assert.False(Banner.Visible)
        Assert.Equal(ConnectionState.Open, cCNN.gCNN.State)
    End Sub

    <Fact> Sub RowGet_WaitsForReconnectAfterServerStops()
        cCNN.Execute("create table Tickets (TicketID integer primary key autoincrement, Name nvarchar(50))")
        cCNN.Execute("insert into Tickets (Name) values ('Ann')")
        Dim lDS As New clsDataSet("Tickets", cCNN)
        Dim lShownWhileWaiting As Boolean
        ' This thread is inside Row_Get when the timer is due, so the tick can only run while
        ' Row_Get pumps messages. After 1.5 seconds it records whether the banner showed and then
        ' restarts the server, which lets Row_Get finish.
        Dim lTimer As New Timer With {.Interval = 1500}
        AddHandler lTimer.Tick, Sub()
                                    lTimer.Stop()
                                    lShownWhileWaiting = Banner.Visible
                                    gServer.Start()
                                End Sub
        gServer.Stop()
        lTimer.Start()
        Assert.Equal("Ann", lDS.Row_Get("select * from Tickets")("Name"))
        Assert.True(lShownWhileWaiting)
        Assert.False(Banner.Visible)
    End Sub

End Class

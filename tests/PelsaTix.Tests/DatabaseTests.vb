''' <summary>
''' clsCNN and clsDataSet through the SQL Server stand-in, on a table with an identity key.
''' </summary>
Public Class DatabaseTests
    Implements IDisposable
    Private gServer As New StandIn
    Private gCNN As clsCNN

    Public Sub New()
        ' The form only serves as the banner container and is never shown.
        gCNN = New clsCNN(gServer.ConnectionString, New Form)
        ' xUnit builds a new instance for each test, and each StandIn has its own fresh temporary
        ' SQLite file, so creating the table never collides between tests.
        gCNN.Execute("create table Tickets (TicketID integer primary key autoincrement, Name nvarchar(50), Seats int)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        gServer.Dispose()
    End Sub

    <Fact> Sub Connection_OpenAndExecute()
        Assert.Equal(ConnectionState.Open, gCNN.gCNN.State)
        gCNN.Execute("insert into Tickets (Name, Seats) values ('Ann', 2)")
        gCNN.Execute("update Tickets set Seats = 3 where Name = 'Ann'")
        Dim lRows As DataRowCollection = gCNN.Open("select Name, Seats from Tickets").Tables(0).Rows
        Assert.Equal(1, lRows.Count)
        Assert.Equal("Ann", lRows(0)("Name"))
        Assert.Equal(3, lRows(0)("Seats"))
    End Sub

    <Fact> Sub DataSet_RowAddAndIdentity()
        Dim lDS As New clsDataSet("Tickets", gCNN)
        For Each lName As String In {"Ann", "Bob"}
            Dim r As DataRow = lDS.Row_New()
            r("Name") = lName
            r("Seats") = 1
            lDS.Row_Add(r)
        Next
        ' Autoincrement keys start at 1 in an empty table, so Bob, the second row added, gets 2;
        ' that is the value Identity returns and the key the next query looks up.
        Assert.Equal(2, lDS.Identity())
        Assert.Equal("Bob", gCNN.Open("select Name from Tickets where TicketID = 2").Tables(0).Rows(0)("Name"))
    End Sub

    <Fact> Sub DataSet_GetOrCreateThenAddOrUpdate()
        Dim lDS As New clsDataSet("Tickets", gCNN)
        Dim lAdd As Boolean
        ' No row matches yet, so lAdd comes back True and Row_AddOrUpdate inserts. The second call
        ' at 481 finds the row, sets lAdd False and updates it, so the table still holds a single
        ' row.
        Dim r As DataRow = lDS.Row_GetOrCreate("select * from Tickets where Name = 'Ann'", lAdd)
        Assert.True(lAdd)
        r("Name") = "Ann"
        r("Seats") = 2
        lDS.Row_AddOrUpdate(r, lAdd)

        r = lDS.Row_GetOrCreate("select * from Tickets where Name = 'Ann'", lAdd)
        Assert.False(lAdd)
        r("Seats") = 5
        lDS.Row_AddOrUpdate(r, lAdd)
        Dim lRows As DataRowCollection = gCNN.Open("select * from Tickets").Tables(0).Rows
        Assert.Equal(1, lRows.Count)
        Assert.Equal(5, lRows(0)("Seats"))
    End Sub

    <Fact> Sub DataSet_Queries()
        gCNN.Execute("insert into Tickets (Name, Seats) values ('Ann', 2)")
        gCNN.Execute("insert into Tickets (Name, Seats) values ('Bob', 4)")
        Dim lDS As New clsDataSet("Tickets", gCNN)
        Assert.Equal("Bob", lDS.Row_Get("select * from Tickets where Seats = 4")("Name"))
        ' A query that matches no row makes Row_Get give Nothing rather than throw.
        Assert.Null(lDS.Row_Get("select * from Tickets where Seats = 9"))
        lDS.Fill("select * from Tickets")
        Assert.Equal(2, lDS.Row_Count())
        Assert.Equal(1, lDS.DS_Get("select * from Tickets where Name = 'Ann'").Tables(0).Rows.Count)
        Assert.True(lDS.Row_Exists("select * from Tickets where Name = 'Ann'"))
        Assert.False(lDS.Row_Exists("select * from Tickets where Name = 'Cy'"))
        lDS.ExecuteNonQuery("delete from Tickets where Name = 'Ann'")
        Dim lReader As SqlClient.SqlDataReader = lDS.ExecuteReader("select Name from Tickets")
        Assert.True(lReader.Read())
        Assert.Equal("Bob", lReader("Name"))
        Assert.False(lReader.Read())
        lReader.Close()

        lDS.Fill("select * from Tickets")
        ' The edit is only in the filled DataSet until Update writes it back; the final Open reads
        ' SQLite to prove that the change arrived.
        lDS.DS.Tables(0).Rows(0)("Seats") = 7
        lDS.Update()
        Assert.Equal(7, gCNN.Open("select Seats from Tickets").Tables(0).Rows(0)("Seats"))
    End Sub

    <Fact> Sub Connection_RetryOnceTheServerIsUp()
        ' The port is reserved but no server runs yet, so the first connection attempt fails and
        ' shows the error dialog. The helper starts the server before it answers Retry, so the
        ' second attempt connects, and exactly one dialog was shown.
        Dim lServer As New StandIn(False)
        Dim lShown As List(Of String) = AnswerErrorDialog({True}, AddressOf lServer.Start)
        Dim lCNN As New clsCNN(lServer.ConnectionString, New Form)
        Assert.StartsWith("clsCNN:New", lShown.Single())
        Assert.Equal(ConnectionState.Open, lCNN.gCNN.State)
        lServer.Dispose()
    End Sub

    <Fact> Sub DataSet_BadStatementGoesToErrorDialog()
        Dim lDS As New clsDataSet("Tickets", gCNN)
        Dim lShown As List(Of String) = Nothing
        Dim lForm As New Form
        ' Row_Get runs inside Load so that the dialog appears while a message loop runs. Cancel
        ' ends that loop, RunAsProgram returns True, and the shared connection stays open.
        AddHandler lForm.Load, Sub() lDS.Row_Get("select * from Nowhere")
        Assert.True(RunAsProgram(lForm, Sub() lShown = AnswerErrorDialog({False})))
        Assert.StartsWith("clsDataSet:Row_Get", lShown.Single())
        Assert.Contains("Nowhere", lShown.Single())
        Assert.Equal(ConnectionState.Open, gCNN.gCNN.State)
    End Sub

End Class

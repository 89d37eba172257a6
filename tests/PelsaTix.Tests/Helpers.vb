<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SQL Server stand-in from stubs/ as its own process, on a free port with a fresh SQLite file.
''' </summary>
Public Class StandIn
    Implements IDisposable
    Public Port As Integer
    Public DbFile As String = Path.GetTempFileName()
    Private gProcess As Process

    Public Sub New(Optional ByVal pStart As Boolean = True)
        Dim lListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        lListener.Start()
        Port = CType(lListener.LocalEndpoint, Net.IPEndPoint).Port
        lListener.Stop()
        If pStart Then Start()
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=127.0.0.1," & Port & ";User ID=sa;Password=test;Connect Timeout=3;Pooling=false"
        End Get
    End Property

    ''' <summary>
    ''' Writes the program's settings file, beside the test host, pointing at this stand-in, and
    ''' returns its path.
    ''' </summary>
    Public Function WriteSettings() As String
        Dim lIni As String = Path.Combine(Application.StartupPath, "PelsaTix.ini")
        File.WriteAllText(lIni, "[Database]" & vbLf & "ConnectionString=" & ConnectionString & vbLf)
        Return lIni
    End Function

    Public Sub Start()
        Dim lInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TdsServer.exe") & """ " & Port & " """ & DbFile & """")
        lInfo.UseShellExecute = False
        lInfo.RedirectStandardOutput = True
        gProcess = Process.Start(lInfo)
        ' Its first line is written once it listens.
        gProcess.StandardOutput.ReadLine()
    End Sub

    Public Sub [Stop]()
        gProcess.Kill()
        gProcess.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If gProcess IsNot Nothing AndAlso Not gProcess.HasExited Then [Stop]()
        File.Delete(DbFile)
    End Sub
End Class

Module Helpers
    ''' <summary>
    ''' Gives this thread a fresh error dialog and answers it, each time it shows, with the next
    ''' answer: Retry when True, else Cancel. pOnShow runs before each answer. Returns the texts shown.
    ''' </summary>
    Function AnswerErrorDialog(ByVal pRetry As Boolean(), Optional ByVal pOnShow As Action = Nothing) As List(Of String)
        Dim lShown As New List(Of String)
        Dim lTimer As New Timer With {.Interval = 100}

        cFrmBTErr = New frmBTErr
        AddHandler lTimer.Tick,
            Sub()
                If Not cFrmBTErr.Visible Then Exit Sub
                lShown.Add(cFrmBTErr.lblText.Text)
                If lShown.Count = pRetry.Length Then lTimer.Stop()
                If pOnShow IsNot Nothing Then pOnShow()
                If pRetry(lShown.Count - 1) Then cFrmBTErr.cmdRetry.PerformClick() Else cFrmBTErr.cmdCancel.PerformClick()
            End Sub
        lTimer.Start()
        Return lShown
    End Function

    ''' <summary>
    ''' Runs pForm as the main form of the program on a thread of its own, after pStart, and tells
    ''' whether its message loop ended, as a Cancel's ExitThread ends it, within a minute.
    ''' </summary>
    Function RunAsProgram(ByVal pForm As Form, ByVal pStart As Action) As Boolean
        Dim lThread As New Threading.Thread(Sub()
                                               pStart()
                                               Application.Run(pForm)
                                           End Sub) With {.IsBackground = True}
        lThread.SetApartmentState(Threading.ApartmentState.STA)
        lThread.Start()
        Return lThread.Join(60000)
    End Function
End Module

''' <summary>
''' The jobs that need no database: settings, printer configuration, debug log, error dialog, start.
''' </summary>
Public Class LocalTests

    <Fact> Sub Ini_LoadFindChangeSaveDelete()
        Dim lFile As String = Path.GetTempFileName()
        File.WriteAllText(lFile, "[Database]" & vbLf & "ConnectionString=Server=a;Database=b" & vbLf & "[Print]" & vbLf & "Printer=Label" & vbLf)
        Dim lIni As New clsIni
        Assert.True(lIni.LoadFile(lFile))
        Assert.Equal("Server=a;Database=b", lIni.Find("Database", "ConnectionString"))
        Assert.Equal("Default", lIni.Find("Database", "Missing", "Default"))
        ' Without a default, a missing key gives the text NOT FOUND.
        Assert.Equal("NOT FOUND", lIni.Find("Database", "Missing"))

        lIni.Change("Print", "Printer", "Office")
        ' A key that is not yet in its section is added at the section's end, which is why
        ' Timeout=30 is saved after ConnectionString and before [Print].
        lIni.Change("Database", "Timeout", "30")
        lIni.Save()
        Assert.Equal({"[Database]", "ConnectionString=Server=a;Database=b", "Timeout=30", "[Print]", "Printer=Office"}, File.ReadAllLines(lFile))

        Dim lCopy As New clsIni
        lCopy.LoadFile(lFile)
        Assert.Equal("30", lCopy.Find("Database", "Timeout"))
        Assert.True(lCopy.Delete("Database", "Timeout"))
        ' The second Delete returns False because the key is already gone.
        Assert.False(lCopy.Delete("Database", "Timeout"))
        Assert.Equal("NOT FOUND", lCopy.Find("Database", "Timeout"))
        Assert.Equal("Office", lCopy.Find("Print", "Printer"))

        ' More entries than slots: the error dialog, and on Cancel the file is free for the next load.
        Dim lLarge As String = Path.GetTempFileName()
        File.WriteAllLines(lLarge, Enumerable.Range(1, 600).Select(Function(i) "Key" & i & "=" & i))
        Dim lShown As List(Of String) = Nothing
        Dim lReloaded As Boolean
        Dim lForm As New Form
        AddHandler lForm.Load, Sub()
                                   lCopy.LoadFile(lLarge)
                                   ' lCopy is reused after the failed load, so this checks that a
                                   ' cancelled load leaves lCopy able to load again.
                                   lReloaded = lCopy.LoadFile(lFile)
                               End Sub
        Assert.True(RunAsProgram(lForm, Sub() lShown = AnswerErrorDialog({False})))
        Assert.StartsWith("clsIni:LoadFile", lShown.Single())
        Assert.True(lReloaded)
        File.Delete(lLarge)
        File.Delete(lFile)
    End Sub

    <Fact> Sub Ini_LoadFileWithWinDirAndCreate()
        Dim lDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(lDir)
        ' <WinDir> resolves to this variable, as the file turning up in lDir shows. The variable
        ' stays set for the rest of the test run.
        Environment.SetEnvironmentVariable("SystemRoot", lDir)
        Dim lIni As New clsIni
        ' Without the create flag a missing file gives False; with it the file is created and the
        ' load succeeds.
        Assert.False(lIni.LoadFile("<WinDir>New.ini"))
        Assert.True(lIni.LoadFile("<WinDir>New.ini", True))
        Assert.True(File.Exists(Path.Combine(lDir, "New.ini")))

        ' In a folder that isn't there, Save's error dialog; on Cancel the load fails and ends.
        Dim lShown As List(Of String) = Nothing
        Dim lLoaded As Boolean = True
        Dim lForm As New Form
        ' The Missing folder does not exist, so creating the file fails inside Save.
        AddHandler lForm.Load, Sub() lLoaded = lIni.LoadFile("<WinDir>Missing\New.ini", True)
        Assert.True(RunAsProgram(lForm, Sub() lShown = AnswerErrorDialog({False})))
        Assert.StartsWith("clsIni:Save", lShown.Single())
        Assert.False(lLoaded)
        Directory.Delete(lDir, True)
    End Sub

    <Fact> Sub Configuration_SaveToDiskThenDeserialize()
        Dim lConfig As New clsConfiguration
        lConfig.DefaultPrinterName = "Front Desk"
        Assert.Equal("OK", lConfig.SaveToDisk())

        ' SaveToDisk returned OK and wrote this file beside the program, which the read below
        ' relies on.
        Dim lFile As String = Path.Combine(Application.StartupPath, "DymoConfig.xml")
        Dim lRead As New clsConfiguration
        Assert.Equal("OK", lRead.Deserialize(File.ReadAllText(lFile)))
        Assert.Equal("Front Desk", lRead.DefaultPrinterName)
        ' A document of another shape gives an error string rather than an exception.
        Assert.Equal("ERROR: Unable to deserialize document", lRead.Deserialize("<Settings/>"))
        File.Delete(lFile)
    End Sub

    <Fact> Sub DebugLog_AppendsLine()
        Dim lLine As String = "test " & Guid.NewGuid().ToString()
        dbglog(lLine)
        Assert.Equal(lLine, File.ReadAllLines(Path.Combine(Application.CommonAppDataPath, "dbglog.txt")).Last())
    End Sub

    <Fact> Sub ErrorDialog_RetryThenCancel()
        ' Two answers in order: Retry for the first dialog, then Cancel for the second.
        Dim lShown As List(Of String) = AnswerErrorDialog({True, False})
        Try
            ' ErrorEvent runs in the Catch block so that Err is still set, and it appends
            ' Err.Description, which is how Disk full reaches the first text.
            Throw New IOException("Disk full")
        Catch ex As Exception
            cFrmBTErr.pProc = "clsIni:Save"
            cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")
            Assert.Equal("RETRY", cFrmBTErr.pRtn)
            Assert.True(cFrmBTErr.flgRetry)
            cFrmBTErr.ErrorEvent("Invalid SQL statement. SQL=select", 6, "", "", "", 0, "")
            ' Cancel sets pRtn to CANCEL and flgRetry to False.
            Assert.NotEqual("RETRY", cFrmBTErr.pRtn)
            Assert.False(cFrmBTErr.flgRetry)
        End Try
        Assert.Contains("clsIni:Save", lShown(0))
        Assert.Contains("Disk full", lShown(0))
        Assert.Contains("Invalid SQL statement. SQL=select", lShown(1))
    End Sub

    <Fact> Sub Start_FailedConnectionGoesToErrorDialog()
        Dim lServer As New StandIn(False)
        Dim lIni As String = lServer.WriteSettings()
        Dim lShown As List(Of String) = Nothing

        ' Retry tries again; Cancel ends the program's message loop, so Application.Run returns.
        Assert.True(RunAsProgram(New Form1, Sub() lShown = AnswerErrorDialog({True, False})))
        File.Delete(lIni)
        Assert.Equal(2, lShown.Count)
        Assert.StartsWith("clsCNN:New", lShown(1))
        Assert.Contains(lServer.ConnectionString, lShown(1))
        ' cCNN is global, and after the cancelled start it keeps a connection that was never
        ' opened.
        Assert.Equal(ConnectionState.Closed, cCNN.gCNN.State)
    End Sub

End Class

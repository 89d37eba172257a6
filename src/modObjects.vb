' Three helpers share this code. clsDataSet binds a SqlDataAdapter and SqlCommandBuilder to one
' table and reloads or saves its rows from SQL text supplied by the caller. clsIni keeps key=value
' lines in a fixed array with a single cursor, gCurrent, that nearly every member reads or moves,
' so the order of calls decides which entry an operation touches. clsRetry shows a yellow panel
' and reopens a SqlConnection on a timer until it succeeds, then sets flgOK. Row_Get's error path
' polls the same Show and flgOK members on CNN.cRetry, and most error handlers defer to cFrmBTErr,
' either resuming the failed statement or calling ExitThread.
Imports System.Data.SqlClient

Public Class clsDataSet
    ''' <summary>
    ''' Supplies gCNN, the connection that every command and the adapter in this class use.
    ''' </summary>
    Dim CNN As clsCNN
    Public DA As SqlDataAdapter
    Dim CB As SqlCommandBuilder
    ''' <summary>
    ''' Tables(0) is the one working table. Clear followed by Fill reloads its rows but keeps its
    ''' columns.
    ''' </summary>
    Public DS As New DataSet
    ''' <summary>
    ''' Identity and ExecuteNonQuery reuse this command and overwrite its CommandText on each call.
    ''' </summary>
    Public CMD As New SqlCommand
    Dim gFlgAdd As Boolean


    Public Sub New(ByRef pFile As String, ByVal pCNN As clsCNN)
        Me.CNN = pCNN
        ' "top 0" returns the schema with no rows. This gives Tables(0) its columns, so NewRow
        ' works before any data is loaded. The table name is pasted into the query text as is.
        DA = New SqlDataAdapter("select top 0 * from " & pFile, CNN.gCNN)
        ' The builder derives insert, update and delete commands from the adapter's select.
        ' Updates and deletes need the table to have a primary key.
        CB = New SqlCommandBuilder(DA)
        ' Fill opens the connection itself if it is closed and closes it again afterwards. A
        ' connection that is already open stays open.
        Me.DA.Fill(Me.DS)
        CMD.Connection = CNN.gCNN
    End Sub

    Public Function Row_New() As DataRow
        ' The new row is detached and goes nowhere until Row_Add or Row_AddOrUpdate attaches it.
        Row_New = Me.DS.Tables(0).NewRow()
    End Function

    Public Function Row_Add(ByRef r As DataRow)
        Try
            Me.DS.Tables(0).Rows.Add(r)
            ' Update sends every pending change in Tables(0), not only r. On a SqlException the
            ' row stays in the table and only a message box is shown.
            Me.DA.Update(DS, DS.Tables(0).TableName)

        Catch e As SqlException
            MsgBox(Err.Description)
        End Try

    End Function

    Public Sub Fill(ByVal pSql As String)
        Dim tmpCMD As New SqlCommand(pSql, CNN.gCNN)
        ' Clear keeps the table and its columns, so Tables(0) stays valid even when the new query
        ' returns nothing.
        Me.DS.Clear()
        ' The adapter keeps this select for later calls, and Update, Row_Exists and DS_Get use it
        ' too.
        Me.DA.SelectCommand = tmpCMD
        Me.DA.Fill(Me.DS)
    End Sub

    ''' <summary>
    ''' Fills a new DataSet and leaves DS untouched, but it still replaces the adapter's
    ''' SelectCommand.
    ''' </summary>
    Public Function DS_Get(pSql As String) As DataSet
        Dim DST As New DataSet
        Dim tmpCMD As New SqlCommand(pSql, CNN.gCNN)

        Me.DA.SelectCommand = tmpCMD
        Me.DA.Fill(DST)
        DS_Get = DST

    End Function

    Public Function Row_Count() As Long
        Row_Count = Me.DS.Tables(0).Rows.Count
    End Function

    ''' <summary>
    ''' Returns the first row of the result, or Nothing when the query finds no rows.
    ''' </summary>
    Public Function Row_Get(ByVal pSql As String) As DataRow
        Dim tmpCMD As New SqlCommand(pSql, CNN.gCNN)

        ' With On Error, a bare Resume runs the failing statement again, for example the Fill.
        On Error GoTo Err_Row_Get
        Me.DS.Clear()
        Me.DA.SelectCommand = tmpCMD
        Me.DA.Fill(Me.DS)
        If Me.DS.Tables(0).Rows.Count > 0 Then
            Row_Get = Me.DS.Tables(0).Rows(0)
        End If
        Exit Function

Err_Row_Get:
        ' A closed connection here means the Fill could not open it. The retry panel is shown and
        ' the code waits until its flag reports that the connection is open.
        If CNN.gCNN.State = ConnectionState.Closed Then
            CNN.cRetry.Show()
            While CNN.cRetry.flgOK = False
                ' Sleep blocks for a second at a time. DoEvents then lets the panel's timer ticks
                ' and its Retry button run on this thread.
                System.Threading.Thread.Sleep(1000)
                System.Windows.Forms.Application.DoEvents()
            End While
            Resume
        End If
        cFrmBTErr.pProc = "clsDataSet:Row_Get"
        ' Error number 5 adds the SQL text to the report. Every other error gets a blank message.
        If Err.Number = 5 Then
            cFrmBTErr.ErrorEvent("Invalid SQL statement. SQL=" & pSql, 6, "", "", "", 0, "")
        Else
            cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")
        End If


        Select Case cFrmBTErr.pRtn
            Case "RETRY"
                Resume
            Case Else
                ' ExitThread ends this thread's message loop. The function then returns Nothing.
                Application.ExitThread()
                Exit Function
        End Select
    End Function

    ''' <summary>
    ''' Returns the first matching row with pFlgAdd False, or a detached new row with pFlgAdd True.
    ''' Pass the row and the flag to Row_AddOrUpdate after editing.
    ''' </summary>
    Function Row_GetOrCreate(ByVal pSql As String, ByRef pFlgAdd As Boolean) As DataRow
        Dim tmpCMD As New SqlCommand(pSql, CNN.gCNN)

        On Error GoTo Err_Row_GetOrCreate
        Me.DS.Clear()
        Me.DA.SelectCommand = tmpCMD
        Me.DA.Fill(Me.DS)
        If Me.DS.Tables(0).Rows.Count > 0 Then
            Row_GetOrCreate = Me.DS.Tables(0).Rows(0)
            pFlgAdd = False
        Else
            Row_GetOrCreate = Me.DS.Tables(0).NewRow()
            pFlgAdd = True
        End If
        Exit Function

Err_Row_GetOrCreate:
        cFrmBTErr.pProc = "clsDataSet:Row_GetOrCreate"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        Select Case cFrmBTErr.pRtn
            Case "RETRY"
                Resume
            Case Else
                Application.ExitThread()
                Exit Function
        End Select

    End Function

    ''' <summary>
    ''' On the update path r itself is not used. The row's edits are saved only because r belongs to
    ''' DS.Tables(0), and Update writes every pending change in that table.
    ''' </summary>
    Public Sub Row_AddOrUpdate(ByVal r As DataRow, ByVal pFlgAdd As Boolean)
        If pFlgAdd = True Then
            Me.Row_Add(r)
        Else
            Me.Update()
        End If
    End Sub

    Public Sub Update()
        On Error GoTo Err_Update

        ' Writes inserts, updates and deletes pending in Tables(0), using the builder's commands.
        Me.DA.Update(Me.DS, Me.DS.Tables(0).TableName)
        Exit Sub

Err_Update:
        cFrmBTErr.pProc = "clsDataSet:Update"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        Select Case cFrmBTErr.pRtn
            Case "RETRY"
                Resume
            Case Else
                Application.ExitThread()
                Exit Sub
        End Select

    End Sub

    Function Identity() As Long
        CMD.CommandText = "select @@IDENTITY as 'Identity'"
        Dim Reader As SqlDataReader = CMD.ExecuteReader
        If Reader.Read Then
            ' A session with no identity insert yields NULL, and the conversion of that DBNull to
            ' Long fails. No row at all leaves the result at 0.
            Identity = Reader(0)
        End If
        Reader.Close()
    End Function

    ''' <summary>
    ''' The caller owns the returned reader and must close it. While it is open, the connection
    ''' cannot run other commands.
    ''' </summary>
    Function ExecuteReader(ByVal pSQL As String) As SqlDataReader
        Dim tmpCMD As SqlCommand
        tmpCMD = New SqlCommand(pSQL, CNN.gCNN)
        ExecuteReader = tmpCMD.ExecuteReader
    End Function

    Function ExecuteNonQuery(ByVal pSQL As String)
        CMD.CommandText = pSQL
        CMD.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Fills a throwaway DataSet, so DS is untouched but the adapter's SelectCommand is replaced.
    ''' Returns True when at least one row comes back.
    ''' </summary>
    Public Function Row_Exists(ByVal psql As String)
        Dim tmpDS As New DataSet
        Dim tmpCMD As New SqlCommand(psql, CNN.gCNN)

        On Error GoTo Err_Row_Exists
        Me.DA.SelectCommand = tmpCMD
        Me.DA.Fill(tmpDS)
        If tmpDS.Tables(0).Rows.Count > 0 Then
            Row_Exists = True
            Exit Function
        Else
            Row_Exists = False
        End If
        Exit Function

Err_Row_Exists:
        cFrmBTErr.pProc = "clsDataSet:Row_Exists"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        Select Case cFrmBTErr.pRtn
            Case "RETRY"
                Resume
            Case Else
                Application.ExitThread()
                Exit Function
        End Select
    End Function

End Class

''' <summary>
''' Entries sit in Ini(1) to Ini(count) in file order, with index 0 unused. read, ReadPrev, Find,
''' FindSection, Add, Update, Delete and ReadEqual all share the gCurrent cursor.
''' </summary>
Public Class clsIni
    Structure stIniValue
        Dim Section As String
        Dim Item As String
        Dim Data As String
    End Structure
    ''' <summary>
    ''' Has 551 slots, 0 to 550. A file with more than 550 entries overruns the array, and
    ''' LoadFile's error handler catches it.
    ''' </summary>
    Dim Ini(550) As stIniValue
    Public gCurrentIni As String
    Public count As Integer
    Public gCurrent As Integer
    Public gInitialize As Boolean

    Public Function LoadFile(ByVal pFileName As String, Optional ByVal Create As Boolean = False) As Boolean
        Dim Line As String
        Dim Section As String
        Dim y As Integer
        Dim XCount As Integer
        On Error GoTo Err_LoadFile

        ' The "<WinDir>" token becomes the Windows directory with a trailing backslash.
        y = InStr(pFileName, "<WinDir>")
        If y > 0 Then
            pFileName = Replace(pFileName, "<WinDir>", WinDir_Get)
        End If
        gCurrentIni = pFileName

        On Error GoTo Ini_Error
        ' File number 99 is fixed and Save uses it too, so a load and a save cannot overlap.
        FileOpen(99, pFileName, OpenMode.Input)
        On Error GoTo Err_LoadFile
        Section = ""
        XCount = 0

        Do While Not EOF(99)
            Line = LineInput(99)
            If Line = "" Then
                ' do nothing for blank line
            ElseIf Left(Line, 1) = "[" Then
                ' The first and last characters are dropped, so "[Main]" gives the section "Main".
                Section = Mid(Line, 2, Len(Line) - 2)
            Else
                ' Whitespace around "=" is kept. For "Port=1433", y is 5, so Item is
                ' Mid(1,4)="Port" and Data is Mid(6,4)="1433". A line without "=" becomes an item
                ' with empty data.
                y = InStr(Line, "=")

                XCount = XCount + 1
                Ini(XCount).Section = Section
                If y > 0 Then
                    Ini(XCount).Item = Mid(Line, 1, y - 1)
                    Ini(XCount).Data = Mid(Line, y + 1, Len(Line) - y)
                Else
                    Ini(XCount).Item = Line
                    Ini(XCount).Data = ""
                End If
            End If
        Loop

        gCurrent = 1
        count = XCount
        LoadFile = True
        gInitialize = True
        FileClose(99)
        Exit Function

Ini_Error:
        ' With Create, the current entries are written out once to make the file, and Resume
        ' retries the open.
        If Create = True Then
            Create = False
            Save(pFileName)
            Resume
        End If
        LoadFile = False
        Exit Function

Err_LoadFile:
        cFrmBTErr.pProc = "clsIni:LoadFile"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        ' flgRetry from the error form decides between rerunning the failed statement and ending
        ' the thread.
        If cFrmBTErr.flgRetry Then
            Resume
        Else
            ' File number 99 is freed for later loads and saves.
            FileClose(99)
            Application.ExitThread()
            Exit Function
        End If
    End Function


    ''' <summary>
    ''' Advances the cursor before reading. Past the last entry it returns an empty structure and
    ''' leaves the cursor at count.
    ''' </summary>
    Public Function read() As stIniValue
        On Error GoTo Err_Read
        If Not gInitialize Then
            MsgBox("No File Loaded")
            Exit Function
        End If
        gCurrent = gCurrent + 1
        If gCurrent > count Then
            gCurrent = count
            Dim xIni As New stIniValue
            read = xIni
        Else
            read = Ini(gCurrent)
        End If

        Exit Function
Err_Read:
        cFrmBTErr.pProc = "clsIni:read"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Moves the cursor back one place, stopping at 1, and returns that entry.
    ''' </summary>
    Public Function ReadPrev() As stIniValue
        On Error GoTo Err_Read
        If Not gInitialize Then
            MsgBox("Nofile Loaded")
            Exit Function
        End If
        gCurrent = gCurrent - 1
        If gCurrent < 1 Then
            gCurrent = 1
        End If
        ReadPrev = Ini(gCurrent)

        Exit Function
Err_Read:
        cFrmBTErr.pProc = "clsIni:read"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Function
        End If

    End Function


    Public Function WinDir_Get() As String
        ' Environ returns "" for an unset variable, which leaves just "\" and triggers the
        ' SystemRoot fallback.
        WinDir_Get = Environ("winbootdir") & "\"
        If WinDir_Get = "\" Then
            WinDir_Get = Environ("SystemRoot") & "\"
        End If
    End Function

    ''' <summary>
    ''' Inserts the entry after the last entry of its section, so each section stays in one block. A
    ''' section that is not found goes at the end.
    ''' </summary>
    Public Sub Add(ByVal pSection As String, ByVal pItem As String, ByVal pData As String)
        Dim x As Integer
        On Error GoTo Err_Add

        ' FindSection runs with pContinue True, so the search starts at the cursor. A section
        ' lying wholly before the cursor counts as missing and is added again at the end.
        If FindSection(pSection) = False Then
            gCurrent = count + 1
        End If

        Do Until gCurrent > count
            If Ini(gCurrent).Section <> pSection Then
                Exit Do
            End If
            gCurrent = gCurrent + 1
        Loop


        If gCurrent <= count Then
            ' Shifts from the end downward so no entry is overwritten. With A,A,B, adding to A
            ' stops at 3, moves B to 4, and writes the new entry into 3.
            For x = count To gCurrent Step -1
                Ini(x + 1).Item = Ini(x).Item
                Ini(x + 1).Section = Ini(x).Section
                Ini(x + 1).Data = Ini(x).Data
            Next
            count = count + 1
        Else
            count = count + 1
            gCurrent = count
        End If

        Ini(gCurrent).Section = pSection
        Ini(gCurrent).Item = pItem
        Ini(gCurrent).Data = pData

        Exit Sub
Err_Add:
        cFrmBTErr.pProc = "clsIni:read"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Matching is exact and case-sensitive. With pContinue the search starts at gCurrent itself,
    ''' which includes the last hit, so callers move the cursor forward first, as ReadEqual does.
    ''' </summary>
    Function Find(ByVal pSection As String, ByVal pItem As String, Optional ByVal pDefault As String = "", Optional ByVal pContinue As Boolean = False) As String
        Dim x As Integer

        On Error GoTo Err_Find

        If pContinue = False Then
            gCurrent = 1
        End If

        For x = gCurrent To count
            If pSection = Ini(x).Section Then
                If pItem = Ini(x).Item Then
                    Find = Ini(x).Data
                    gCurrent = x
                    Exit Function
                End If
            End If
        Next

        ' Find is still Nothing here and compares equal to "", so the test depends only on
        ' pDefault. Stored data that reads "NOT FOUND" cannot be told apart from a miss.
        If (pDefault <> "" And Find = "") Then
            Find = pDefault
        Else
            Find = "NOT FOUND"
        End If

        Exit Function
Err_Find:
        cFrmBTErr.pProc = "clsIni:Find"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' By default the search resumes at the cursor. A miss returns False and leaves the cursor
    ''' where it was.
    ''' </summary>
    Function FindSection(ByVal pSection As String, Optional ByVal pContinue As Boolean = True) As Boolean
        Dim x As Integer

        On Error GoTo Err_Find

        If pContinue = False Then
            gCurrent = 1
        End If

        For x = gCurrent To count
            If pSection = Ini(x).Section Then
                FindSection = True
                gCurrent = x
                Exit Function
            End If
        Next

        Exit Function
Err_Find:
        cFrmBTErr.pProc = "clsIni:FindSection"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Function
        End If

    End Function

    Sub Save(Optional ByVal pFileName As String = "")
        Dim x As Integer
        Dim Section As String

        On Error GoTo Err_Save

        ' With no name given, Save writes back to the file last passed to LoadFile.
        If pFileName = "" Then
            pFileName = gCurrentIni
        End If

        FileOpen(99, pFileName, OpenMode.Output)
        For x = 1 To count
            ' Section starts as Nothing, which equals "", so entries with an empty section at the
            ' start are written with no header.
            If Section <> Ini(x).Section Then
                PrintLine(99, "[" & Trim(Ini(x).Section) & "]")
                Section = Ini(x).Section
            End If
            PrintLine(99, Ini(x).Item & "=" & Ini(x).Data)
        Next
        FileClose(99)

        Exit Sub
Err_Save:
        cFrmBTErr.pProc = "clsIni:Save"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Overwrites the data of whatever entry the cursor points at. Position the cursor first with
    ''' Find or ReadEqual.
    ''' </summary>
    Sub Update(ByVal pData As String)
        On Error GoTo Err_Update
        Ini(gCurrent).Data = pData
        Exit Sub
Err_Update:
        cFrmBTErr.pProc = "clsIni:Update"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Sub
        End If

    End Sub

    Function Delete(Optional ByVal pSection As String = "", Optional ByVal pItem As String = "") As Boolean
        Dim x As Integer
        Dim y As Integer
        Dim l As String
        On Error GoTo Err_Delete

        Delete = False
        ' With a section and an item, Find locates the entry. With only a section, its first entry
        ' from the cursor onward is used. With neither, the entry at the cursor is removed.
        If Not pSection = "" Then
            If Not pItem = "" Then
                l = Find(pSection, pItem)
                If l = "NOT FOUND" Then
                    Exit Function
                End If
            Else
                If FindSection(pSection) = False Then Exit Function
            End If
        End If

        gCurrent = gCurrent + 1
        ' Moves every later entry down one slot, closing the gap left by the removed entry.
        For x = gCurrent To count
            Ini(x - 1).Item = Ini(x).Item
            Ini(x - 1).Section = Ini(x).Section
            Ini(x - 1).Data = Ini(x).Data
        Next
        Ini(count).Item = ""
        Ini(count).Section = ""
        Ini(count).Data = Ini(x).Data
        count = count - 1
        Delete = True
        Exit Function

Err_Delete:
        cFrmBTErr.pProc = "clsIni:Delete"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Only slot 1 is blanked. Older slots keep their values but lie beyond count, and gCurrent and
    ''' gInitialize are unchanged.
    ''' </summary>
    Sub clear()
        On Error GoTo Err_Clear
        count = 0
        Ini(1).Section = ""
        Ini(1).Item = ""
        Ini(1).Data = ""
        Exit Sub

Err_Clear:
        cFrmBTErr.pProc = "clsIni:Delete"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Sub
        End If
    End Sub

    Sub Change(ByVal pSection As String, ByVal pItem As String, ByVal pData As String)
        On Error GoTo Err_Change

        ' A hit leaves the cursor on the entry for Update. A miss has already reset the cursor to
        ' 1, so Add's section search covers the whole list.
        If Find(pSection, pItem) = "NOT FOUND" Then
            Add(pSection, pItem, pData)

        Else
            Update(pData)

        End If
        Exit Sub

Err_Change:
        cFrmBTErr.pProc = "clsIni:Delete"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Returns the next entry after the cursor with the same section and item, by default those of
    ''' the current entry. Repeated calls walk through the duplicates until "NOT FOUND".
    ''' </summary>
    Public Function ReadEqual(Optional ByVal pSection As String = "", Optional ByVal pItem As String = "") As String
        On Error GoTo Err_Read
        If Not gInitialize Then
            MsgBox("No File Loaded")
            Exit Function
        End If
        If pSection = "" Then
            pSection = Ini(gCurrent).Section
        End If
        If pItem = "" Then
            pItem = Ini(gCurrent).Item
        End If

        gCurrent = gCurrent + 1
        ReadEqual = Find(pSection, pItem, , True)

        Exit Function
Err_Read:
        cFrmBTErr.pProc = "clsIni:ReadEqual"
        cFrmBTErr.ErrorEvent("", 6, "", "", "", 0, "")

        If cFrmBTErr.flgRetry Then
            Resume
        Else
            Application.ExitThread()
            Exit Function
        End If


    End Function

End Class

''' <summary>
''' Lays a yellow panel with a label and a Retry button over the container, reopens gSQLCNN on a
''' timer, and sets flgOK once it opens.
''' </summary>
Public Class clsRetry
    Private WithEvents gPic As PictureBox
    Private gLabel As Label
    Private WithEvents gCmd As Button
    ''' <summary>
    ''' Used late-bound, so any object that exposes a Controls collection works.
    ''' </summary>
    Private gContainer As Object
    Private gRetryCount As Integer ' used to control how often messages appear.
    Private gSQLCNN As SqlClient.SqlConnection
    ' Local controls used for retries
    Private gControl As Control
    Private WithEvents gTimNetworkUP As Timer
    Public flgOK As Boolean

    ''' <summary>
    ''' The controls are created here but only placed and shown on the first call to Show.
    ''' </summary>
    Public Sub New(ByVal pCNN As SqlConnection, ByVal pContainer As Object)
        gPic = New PictureBox
        gLabel = New Label
        gCmd = New Button

        gContainer = pContainer
        gSQLCNN = pCNN

    End Sub


    Private Sub Initialize()
        ' A Static local in an instance method is held per instance, so each panel is built once.
        Static Initialized As Boolean

        If Initialized = True Then Exit Sub
        Initialized = True

        ' Add Picture Control for messages.
        gContainer.controls.add(gPic)
        gPic.Top = 10
        gPic.Left = 10
        gPic.Width = 375
        gPic.Height = 58
        gPic.BackColor = Color.Yellow
        gPic.BorderStyle = BorderStyle.FixedSingle
        gPic.BringToFront()

        ' Add Label Control for messages.
        gLabel.AutoSize = True
        gLabel.Text = "Connection failure. Waiting for network connection."
        gLabel.Left = 10
        gLabel.Font = New Font("ARIAL", 10, FontStyle.Regular)
        gPic.Controls.Add(gLabel)

        ' Add Retry button to manually retry the connection.
        gCmd.Top = 25
        gCmd.Left = 160
        gCmd.Text = "Retry"
        gCmd.BackColor = Color.LightGray
        gPic.Controls.Add(gCmd)

        ' A Windows Forms timer ticks on the UI thread, so a caller that blocks must pump messages
        ' for it to fire.
        gTimNetworkUP = New Timer()
        gTimNetworkUP.Interval = 100
        gTimNetworkUP.Enabled = True
    End Sub

    Private Sub gCmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gCmd.Click
        ' A manual retry resets the attempt count, which brings back the short 3-second interval.
        gRetryCount = 1
        gTimNetworkUP.Enabled = False
        CNN_Retry()
    End Sub

    Private Sub gTimNetworkUP_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gTimNetworkUP.Tick
        Dim flgNetworkUP As Boolean
        ' The timer is stopped during each check. It restarts only on a network failure or a
        ' failed open.
        gTimNetworkUP.Enabled = False
        flgNetworkUP = System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
        If flgNetworkUP = True Then
            CNN_Retry()

        Else
            gLabel.Text = "Network failure. Waiting for network connection."
            gTimNetworkUP.Interval = 100
            gTimNetworkUP.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' On success the panel is hidden, flgOK is set and the timer stays off. On failure the next
    ''' try is scheduled: attempts 1 to 19 wait 3 seconds and later attempts wait 30 seconds.
    ''' </summary>
    Private Sub CNN_Retry()

        If gRetryCount = 0 Then gRetryCount = 1
        gLabel.Text = "(Attempt - " & gRetryCount & ") Retrying connection to server."
        ' DoEvents repaints the label before Open blocks the thread.
        System.Windows.Forms.Application.DoEvents()
        Try
            ' Open on a connection that is not closed throws, and that lands in the Catch like any
            ' other failure.
            gSQLCNN.Open()
            gPic.Visible = False
            flgOK = True
        Catch
            If gRetryCount < 20 Then
                gLabel.Text = "(Attempts - " & gRetryCount & ") Connection failed.  Waiting 3 secs to retry."
                System.Windows.Forms.Application.DoEvents()
                gTimNetworkUP.Interval = 3000
                gTimNetworkUP.Enabled = True
            Else
                gLabel.Text = "(Attempts - " & gRetryCount & ") Connection failed.  Waiting 30 secs to retry."
                System.Windows.Forms.Application.DoEvents()
                gTimNetworkUP.Interval = 30000
                gTimNetworkUP.Enabled = True
            End If
        End Try
        gRetryCount = gRetryCount + 1
    End Sub

    Public Sub Show()
        Initialize()

        ' If private variables are not intialized then initialize private variables.

        gLabel.Text = "Network failure. Waiting for network connection."
        flgOK = False
        ' The count restarts only when the panel was hidden, so repeated Show calls during one
        ' outage keep counting attempts.
        If gPic.Visible = False Then gRetryCount = 1
        gPic.Visible = True
        gTimNetworkUP.Enabled = True

    End Sub
End Class

' Wraps a SQL Server connection and holds shared globals, including a debug log appended under the
' common app data folder. clsCNN opens the connection, pairs it with a retry helper shown whenever
' the connection closes, and fills DataSets or runs non-query commands. Open failures go to the
' shared error form; a "RETRY" answer repeats the failed statement, any other ends the application
' thread.
Imports System.Data.SqlClient
Imports System.Data
Imports DYMO.Label.Framework

Module BTCore
    Public cCNN As clsCNN
    Public cINI As New clsIni
    Public cFrmBTErr As New frmBTErr

    Public Sub dbglog(ByVal pText As String)
        ' The fixed file number 99 must not be in use elsewhere when this runs.
        FileOpen(99, IO.Path.Combine(Application.CommonAppDataPath, "dbglog.txt"), OpenMode.Append)
        PrintLine(99, pText)
        FileClose(99)
    End Sub

End Module
Public Class clsCNN
    Public WithEvents gCNN As New SqlConnection
    Public cRetry As clsRetry

    Private Sub Connection_Check() Handles gCNN.StateChange
        If gCNN.State = ConnectionState.Closed Then
            cRetry.Show()
        End If
    End Sub

    Public Sub New(ByVal pConnectionString As String, ByVal pContainer As Object)
        On Error GoTo Err_Open
        With gCNN
            .ConnectionString = pConnectionString
        End With
        ' The retry helper must exist before Open, since a later close raises StateChange and
        ' Connection_Check calls it.
        cRetry = New clsRetry(gCNN, pContainer)
        gCNN.Open()

Exit_Open:
        Exit Sub

Err_Open:
        With cFrmBTErr
            .pProc = "clsCNN:New"
            .ErrorEvent("", 6, "Error connecting to SQL database", "Error connecting to SQL database - " & pConnectionString, _
                     "Check connection to the SQL sever using ping.  Verify the SQL server is up and running.", 0, "")
            Select Case .pRtn
                Case "RETRY"
                    ' Resume repeats the failing statement, so the user may retry any number of
                    ' times.
                    Resume
            End Select
        End With
        System.Windows.Forms.Application.ExitThread()
    End Sub

    Public Function Open(ByVal pSQL As String) As DataSet
        Dim cSDA As New SqlDataAdapter(pSQL, gCNN)
        Dim dsRetVal As New DataSet

        On Error GoTo Err_Open
        cSDA.Fill(dsRetVal)
        Open = dsRetVal
Exit_Open:
        Exit Function

Err_Open:
        With cFrmBTErr
            .pProc = "clsCNN:Open"
            .ErrorEvent("", 6, "", "", "", 0, "")
            Select Case .pRtn
                Case "RETRY"
                    Resume
            End Select
        End With
        System.Windows.Forms.Application.ExitThread()
    End Function

    Public Sub Execute(ByVal pSQL As String)
        Dim cSQL As New SqlCommand(pSQL, gCNN)
        ' No handler here, so failures reach the caller.
        cSQL.ExecuteNonQuery()
    End Sub

End Class

''' <summary>
''' The error dialog behind cFrmBTErr. The caller sets pProc, calls ErrorEvent, and reads pRtn or
''' flgRetry: "RETRY" and True when the user chose Retry.
''' </summary>
Public Class frmBTErr
    Inherits Form
    Public pProc As String
    Public pRtn As String
    Public flgRetry As Boolean
    Friend lblText As New Label
    Friend cmdRetry As New Button
    Friend cmdCancel As New Button

    Public Sub New()
        Text = "Error"
        Width = 520
        Height = 240
        lblText.SetBounds(10, 10, 490, 150)
        cmdRetry.SetBounds(320, 170, 85, 25)
        cmdRetry.Text = "Retry"
        cmdRetry.DialogResult = DialogResult.Retry
        cmdCancel.SetBounds(415, 170, 85, 25)
        cmdCancel.Text = "Cancel"
        cmdCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lblText, cmdRetry, cmdCancel})
    End Sub

    ''' <summary>
    ''' Shows pProc, the text arguments that are not empty and the error being handled, and waits
    ''' for the answer.
    ''' </summary>
    Public Sub ErrorEvent(ByVal pMessage As String, ByVal pLevel As Integer, ByVal pTitle As String, ByVal pDescription As String, ByVal pAction As String, ByVal pNumber As Integer, ByVal pSource As String)
        Dim lText As String = pProc
        Dim lPart As String

        For Each lPart In New String() {pTitle, pMessage, pDescription, pAction, pSource}
            If lPart <> "" Then lText = lText & vbCrLf & lPart
        Next
        If Err.Number <> 0 Then lText = lText & vbCrLf & "Error " & Err.Number & ": " & Err.Description
        lblText.Text = lText
        flgRetry = (ShowDialog() = DialogResult.Retry)
        pRtn = IIf(flgRetry, "RETRY", "CANCEL")
    End Sub

End Class

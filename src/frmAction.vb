''' <summary>
''' A dialog that offers four fixed actions in the Action list and hands the chosen one back through
''' the shared TempVars packet. OK stores the selected text under the "Action" key and then closes
''' the form. Cancel closes without touching TempVars, so the caller still sees whatever it held
''' before.
''' </summary>
Friend Class frmAction
    Inherits System.Windows.Forms.Form

    Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
        On Error GoTo ErrorHandler
        ' A fresh packet replaces the previous shared one, so keys set elsewhere earlier do not
        ' reach the caller.
        TempVars = New UCClient.dbPacket
        TempVars.Value("Action") = Action.Text
        Me.Close()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmAction.OK_Click")
        Resume Next
    End Sub

    Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
        On Error GoTo ErrorHandler
        Me.Close()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmAction.Cancel_Click")
        Resume Next
    End Sub

    Private Sub frmAction_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        ' Clearing first keeps a repeated load from listing the actions twice.
        Action.Items.Clear()
        Action.Items.Add("Show Contact")
        Action.Items.Add("Create mail message")
        Action.Items.Add("Create appointment")
        Action.Items.Add("New contact")
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmAction.Form_Load")
        ' Resume Next continues after the failing statement, so the remaining items are still
        ' added.
        Resume Next
    End Sub
End Class

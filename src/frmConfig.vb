''' <summary>
''' An editor for settings carried in the shared TempVars packet. On load, cConfig is filled from
''' TempVars. OK replaces TempVars with cConfig's values, and Cancel closes leaving TempVars as it
''' was passed in. Errors are reported to DealError with a location tag.
''' </summary>
Friend Class frmConfig

    Private Sub frmConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        cConfig.SetValues(TempVars)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmConfig.Form_Load")
        Resume Next
    End Sub

    Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        On Error GoTo ErrorHandler
        Me.Close()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmConfig.Cancel_Click")
        Resume Next
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        On Error GoTo ErrorHandler
        ' This replaces the whole shared packet rather than merging into it.
        TempVars = cConfig.GetValues
        Me.Close()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.frmConfig.OK_Click")
        ' Resume Next means that a failing GetValues still leads on to closing the form.
        Resume Next
    End Sub

    Private Sub btnMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class

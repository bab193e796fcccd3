Public Class ParaMESH_Wait
    Private Sub ParaMESH_Wait_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing And (Obj_Source.IsBusy Or Ext_Update.IsBusy) Then    'Keep form running until the download completes
            MsgBox("Please wait for the process to complete.")
            e.Cancel = True
        Else
            e.Cancel = False
        End If
    End Sub

    Private Sub Ext_Update_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Ext_Update.DoWork
        'Run update
        Dim updateProc As New Process
        With updateProc
            With .StartInfo
                .WorkingDirectory = System.IO.Directory.GetCurrentDirectory
                .FileName = e.Argument.ToString()
            End With
            .Start()
            .WaitForExit()  'Keep the worker busy until the update has installed
            .Close()    'Release the process handle
        End With
    End Sub
End Class

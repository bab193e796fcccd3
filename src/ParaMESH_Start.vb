Friend Module ParaMESH_Start
#Region "Web Download Module"
    Public Obj_Source As New System.Net.WebClient    'Download object for downloading update files
    Public Sub On_Update(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)    'Update progress bar based on the amount downloaded
        My.Forms.ParaMESH_Wait.Bar_Status.Value = e.ProgressPercentage
    End Sub
#End Region
#Region "Loading and Auto Update Module"
    Sub Main()
        Dim Update_Success As Boolean = True    'Is the program current?
        If Not IO.File.Exists("ParaMESH_Start.txt") Then    'Only start program if there is a version number available
            Exit Sub
        End If
        AddHandler Obj_Source.DownloadProgressChanged, AddressOf On_Update    'Add status update for download progress bar
        Dim Current_Version, Last_Version As String 'Version number
        Dim Version_File, File_Read As IO.StreamReader 'Read in version number
        Dim Download_URL As String = "http://www.updates.example/paramesh/update"    'Download files from this path
        Try
            Version_File = New IO.StreamReader(Obj_Source.OpenRead(Download_URL & "/ParaMESH_Start.txt"))
            Last_Version = ""
            With Version_File
                Last_Version = .ReadToEnd()
                .Close()
            End With            'Read current version number from internet
            File_Read = New IO.StreamReader("ParaMESH_Start.txt")   'Current version
            Current_Version = ""
            With File_Read
                Current_Version = .ReadToEnd()
                .Close()
            End With
            'Check if the internet download version number is higher than the current number
            If Last_Version.Length > 0 And Current_Version.Length > 0 Then
                If IsNumeric(Last_Version) And IsNumeric(Current_Version) Then
                    If Convert.ToDouble(Last_Version) > Convert.ToDouble(Current_Version) Then
                        Dim Download_Resp As MsgBoxResult
                        Download_Resp = MsgBox("An update for ParaMESH is available.  Do you wish to install it?", MsgBoxStyle.YesNo, "ParaMESH")    'Prompt user if update should be downloaded
                        If Download_Resp = MsgBoxResult.Yes Then
                            With My.Forms.ParaMESH_Wait 'Diplay progress bar for respective update
                                .Show()
                                .Box_Message.Text = "Please wait while ParaMESH downloads the update..."
                                Dim Internet_Cache As String = System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
                                Try
                                    Obj_Source.DownloadFileAsync(New Uri(Download_URL & "/ParaMESH_Update." & Last_Version), Internet_Cache & "\ParaMESH_Update.exe")   'Download update from internet (background process)
                                    While Obj_Source.IsBusy    'Wait for the download to complete
                                        Windows.Forms.Application.DoEvents()
                                    End While
                                    If IO.File.Exists(Internet_Cache & "\ParaMESH_Update.exe") Then    'If download was successful, run it.  Otherwise, load normal ParaMESH
                                        Dim Check_File As New IO.FileInfo(Internet_Cache & "\ParaMESH_Update.exe")
                                        If Check_File.Length > 0 Then
                                            .Box_Message.Text = "Please wait while ParaMESH installs the update..."
                                            Try 'Run the update file
                                                With .Ext_Update
                                                    .RunWorkerAsync(Internet_Cache & "\ParaMESH_Update.exe")
                                                    While .IsBusy
                                                        Windows.Forms.Application.DoEvents()
                                                    End While
                                                End With
                                            Catch ex As Exception
                                                Update_Success = False
                                            End Try
                                        Else
                                            Update_Success = False
                                        End If
                                        'Clean up by deleting downloaded files
                                        Dim Del_File As Boolean = False
                                        Dim Del_Tries As Integer = 0    'Give up after 10 tries if the file stays locked
                                        While Not Del_File And Del_Tries < 10
                                            Try
                                                IO.File.Delete(Internet_Cache & "\ParaMESH_Update.exe")
                                                Del_File = True
                                            Catch ex As Exception
                                                Del_File = False
                                                Del_Tries += 1
                                                Threading.Thread.Sleep(500)    'Pause before trying again
                                            End Try
                                        End While
                                    Else
                                        Update_Success = False
                                    End If
                                Catch ex As Exception
                                    Update_Success = False
                                End Try
                                .Close()
                            End With
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If Version_File IsNot Nothing Then Version_File.Close()    'Release the connection if reading the version number failed
        End Try
        'Loader
        If Update_Success Then  'Update was successful
            If IO.File.Exists("ParaMESH_IO.exe") Then
                Process.Start("ParaMESH_IO.exe")    'Start program
            End If
        Else 'Update failed
            MsgBox("ParaMESH was unable to download the update.  Please try again.  If this error is persistent, visit ParaMESH online to manually install update.", MsgBoxStyle.OkOnly, "ParaMESH")
            Try
                Process.Start("http://www.updates.example/paramesh/")
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region
End Module

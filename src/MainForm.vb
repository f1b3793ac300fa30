' The launcher's main window: runs the jobs of SaiyanServerUtil in order on a worker thread,
' shows the progress that they report and closes once the POS is started.
Class MainForm
    Inherits Form

    Private ReadOnly LabelStatus As New Label With {.Dock = DockStyle.Top, .Height = 30}
    Private ReadOnly FileProgressBar As New ProgressBar With {.Dock = DockStyle.Top, .Maximum = 100}
    Private ReadOnly LabelSpeed As New Label With {.Dock = DockStyle.Top}
    Private ReadOnly LabelPerc As New Label With {.Dock = DockStyle.Top}
    Private ReadOnly LabelDownloaded As New Label With {.Dock = DockStyle.Top}

    Public Sub New()
        Text = Application.ProductName
        ClientSize = New Size(420, 130)
        Controls.AddRange(New Control() {LabelDownloaded, LabelPerc, LabelSpeed, FileProgressBar, LabelStatus})
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Dim worker As New Threading.Thread(AddressOf RunJobs) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub RunJobs()
        Dim stepName As String = "Stopping the POS"
        Try
            SaiyanServerUtil.KillJavaProcess()
            stepName = "Saving the splash image"
            SaiyanServerUtil.GetRandomImage()
            stepName = "Checking for updates"
            Dim versionWrapper As VersionWrapper = SaiyanServerUtil.GetVersionWrapper(AddressOf SetTextForTotalProgressBar, 0)
            If versionWrapper IsNot Nothing Then
                stepName = "Checking for Java"
                Dim java As String = SaiyanServerUtil.CheckAndInstallJava(AddressOf SetTextForTotalProgressBar, AddressOf SetValueForFileProgressBar, AddressOf SetTextForLabelSpeed, AddressOf SetTextForLabelPerc, AddressOf SetTextForLabelDownloaded, versionWrapper.jreCheckSum)
                If java <> String.Empty Then
                    stepName = "Updating the POS"
                    If SaiyanServerUtil.UpdatePosJar(AddressOf SetTextForTotalProgressBar, AddressOf SetValueForFileProgressBar, AddressOf SetTextForLabelSpeed, AddressOf SetTextForLabelPerc, AddressOf SetTextForLabelDownloaded, versionWrapper.version, versionWrapper.posCheckSum) Then
                        stepName = "Registering the POS to run at logon"
                        SaiyanServerUtil.RunPrideVelOnStartup()
                        stepName = "Starting the POS"
                        SaiyanServerUtil.StartPrideVel(java)
                        BeginInvoke(New MethodInvoker(AddressOf Close))
                        Return
                    End If
                End If
            End If
            SetTextForTotalProgressBar(stepName & " failed")
        Catch ex As Exception
            SetTextForTotalProgressBar(stepName & " failed: " & ex.Message)
        End Try
    End Sub

    Private Sub SetTextForTotalProgressBar(text As String)
        BeginInvoke(New MethodInvoker(Sub() LabelStatus.Text = text))
    End Sub

    Private Sub SetValueForFileProgressBar(value As Integer)
        BeginInvoke(New MethodInvoker(Sub() FileProgressBar.Value = value))
    End Sub

    Private Sub SetTextForLabelSpeed(text As String)
        BeginInvoke(New MethodInvoker(Sub() LabelSpeed.Text = text))
    End Sub

    Private Sub SetTextForLabelPerc(text As String)
        BeginInvoke(New MethodInvoker(Sub() LabelPerc.Text = text))
    End Sub

    Private Sub SetTextForLabelDownloaded(text As String)
        BeginInvoke(New MethodInvoker(Sub() LabelDownloaded.Text = text))
    End Sub
End Class

Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            MainForm = My.Forms.MainForm
        End Sub
    End Class
End Namespace

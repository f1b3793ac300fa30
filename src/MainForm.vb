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
        Dim setTextForTotalProgressBar As Action(Of String) = OnWindow(Of String)(Sub(text) LabelStatus.Text = text)
        Dim setValueForFileProgressBar As Action(Of Integer) = OnWindow(Of Integer)(Sub(value) FileProgressBar.Value = value)
        Dim setTextForLabelSpeed As Action(Of String) = OnWindow(Of String)(Sub(text) LabelSpeed.Text = text)
        Dim setTextForLabelPerc As Action(Of String) = OnWindow(Of String)(Sub(text) LabelPerc.Text = text)
        Dim setTextForLabelDownloaded As Action(Of String) = OnWindow(Of String)(Sub(text) LabelDownloaded.Text = text)
        Dim stepName As String = "Stopping the POS"
        Try
            SaiyanServerUtil.KillJavaProcess()
            stepName = "Saving the splash image"
            SaiyanServerUtil.GetRandomImage()
            stepName = "Checking for updates"
            Dim versionWrapper As VersionWrapper = SaiyanServerUtil.GetVersionWrapper(setTextForTotalProgressBar, 0)
            If versionWrapper IsNot Nothing Then
                stepName = "Checking for Java"
                Dim java As String = SaiyanServerUtil.CheckAndInstallJava(setTextForTotalProgressBar, setValueForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, versionWrapper.jreCheckSum)
                If java <> String.Empty Then
                    stepName = "Updating the POS"
                    If SaiyanServerUtil.UpdatePosJar(setTextForTotalProgressBar, setValueForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, versionWrapper.version, versionWrapper.posCheckSum) Then
                        stepName = "Registering the POS to run at logon"
                        SaiyanServerUtil.RunPrideVelOnStartup()
                        stepName = "Starting the POS"
                        SaiyanServerUtil.StartPrideVel(java)
                        BeginInvoke(New MethodInvoker(AddressOf Close))
                        Return
                    End If
                End If
            End If
            setTextForTotalProgressBar(stepName & " failed")
        Catch ex As Exception
            setTextForTotalProgressBar(stepName & " failed: " & ex.Message)
        End Try
    End Sub

    ' A callback for SaiyanServerUtil's worker thread that runs apply on the window's thread.
    Private Function OnWindow(Of T)(apply As Action(Of T)) As Action(Of T)
        Return Sub(value) BeginInvoke(apply, value)
    End Function
End Class

Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            MainForm = My.Forms.MainForm
        End Sub
    End Class
End Namespace

Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Ionic.Zip
Imports Microsoft.Win32
Imports Newtonsoft.Json

''' <summary>
''' Keeps a Java point-of-sale client installed and starts it: it reads version data from a server,
''' finds or installs a suitable Java runtime, downloads and unpacks client updates, and launches
''' the client with that runtime. Downloads and extracted files go into one folder under the user's
''' roaming application data, which GetPrideVelInstallDirectory creates when needed. Each zip there
''' is checked by SHA-256 against a checksum passed in by the caller. Progress reaches the user only
''' through the Action delegates the caller supplies, and the shared stopwatch times the current
''' download or extraction. GetVersionWrapper, CheckAndInstallJava and UpdatePosJar retry by calling
''' themselves with an attempt counter, and StartPrideVel takes the java.exe path that
''' CheckAndInstallJava returns.
''' </summary>
Class SaiyanServerUtil
    Private Shared ReadOnly downloadClient As WebClient
    ''' <summary>
    ''' Shared stopwatch for whichever download or extraction is running; the speed labels divide
    ''' bytes by its elapsed seconds, so each phase resets it before and after and starts it just
    ''' before the transfer begins.
    ''' </summary>
    Private Shared sw As Stopwatch = New Stopwatch()

    ''' <summary>
    ''' Stops Java processes whose executable path contains the install folder's name, meaning
    ''' runtimes unpacked by InstallJRE, and leaves other Java installations running.
    ''' </summary>
    Public Shared Sub KillJavaProcess()
        Dim allProcesses As Process() = Process.GetProcessesByName("java")
        If allProcesses IsNot Nothing Then
            For Each proc As Process In allProcesses
                ' Reading MainModule can throw for processes that have exited or cannot be
                ' inspected; those exceptions are swallowed so the remaining processes are still
                ' checked.
                Try
                    If proc.MainModule.FileName.Contains("jalreRo") Then
                        proc.Kill()
                    End If
                Catch ex As Win32Exception
                Catch ex As NotSupportedException
                Catch ex As InvalidOperationException
                End Try
            Next
        End If
    End Sub


    ''' <summary>
    ''' Compared with the major.minor part of the reported version: "1.8.0_281" parses to 1.8 and
    ''' passes, while "1.7.0_80" parses to 1.7 and fails.
    ''' </summary>
    Private Const MINIMUM_JAVA_VERSION As Single = 1.8F

    ''' <summary>
    ''' Search terms that GetHtmlCode picks from at random.
    ''' </summary>
    Private Shared ReadOnly _topics As New List(Of String)(New String() {"food", "orange chicken", "fried rice"})

    ''' <summary>
    ''' Reads version JSON from the server and deserializes it. On a network error it shows a pause
    ''' message, waits 15 seconds and calls itself with the attempt count raised, so attempts 0, 1
    ''' and 2 are tried and the third failure returns Nothing.
    ''' </summary>
    Public Shared Function GetVersionWrapper(setTextForTotalProgressBar As Action(Of String), installAttempt As Integer) As VersionWrapper
        If installAttempt < 3 Then
            Try
                ' The host comes from a user registry value. Registry.GetValue returns the default
                ' when the value is missing and Nothing when the key is missing; the If fallback
                ' covers the second case, so the default host is used either way.
                Dim requestUrl As String = "http://" & CStr(If(Registry.GetValue("HKEY_CURRENT_USER\Software\JavaSoft\Prefs\net\ddns\brolly\pridevel", "serverName", "pos-server.example"), "pos-server.example")) & "/secure/mobile/getVersion.php"
                Dim request As HttpWebRequest = CType(WebRequest.Create(requestUrl), HttpWebRequest)
                Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse),
                      sr As New StreamReader(response.GetResponseStream())
                    Dim jsonBack As String = sr.ReadToEnd()

                    ' Only WebException is caught, so a body that is not valid JSON for
                    ' VersionWrapper throws out of this method instead of being retried.
                    Return JsonConvert.DeserializeObject(Of VersionWrapper)(jsonBack)
                End Using
            Catch ex As WebException
                setTextForTotalProgressBar.Invoke("Checking for Updates: Error! Pausing..")
                Threading.Thread.Sleep(15000)
                setTextForTotalProgressBar.Invoke("Checking for Updates:")
                Return GetVersionWrapper(setTextForTotalProgressBar, installAttempt + 1)
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Entry overload that starts the attempt count at zero.
    ''' </summary>
    Public Shared Function CheckAndInstallJava(setTextForTotalProgressBar As Action(Of String), setValueForFileProgressBar As Action(Of Integer), setTextForLabelSpeed As Action(Of String), setTextForLabelPerc As Action(Of String), setTextForLabelDownloaded As Action(Of String), jreCheckSum As String) As String
        Return CheckAndInstallJava(setTextForTotalProgressBar, setValueForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, jreCheckSum, 0)
    End Function

    ''' <summary>
    ''' Searches roaming app data for java.exe and returns the path of the first one whose -version
    ''' output reports at least version 1.8 and the HotSpot Client VM. If none qualifies, it
    ''' installs the runtime and searches again. Attempt 0 runs at once, attempts 1 and 2 pause 15
    ''' seconds first, and attempt 3 returns an empty string, which callers must treat as failure.
    ''' </summary>
    Public Shared Function CheckAndInstallJava(setTextForTotalProgressBar As Action(Of String), setValueForFileProgressBar As Action(Of Integer), setTextForLabelSpeed As Action(Of String), setTextForLabelPerc As Action(Of String), setTextForLabelDownloaded As Action(Of String), jreCheckSum As String, installAttempt As Integer) As String
        If installAttempt > 0 And installAttempt < 3 Then
            setTextForTotalProgressBar.Invoke("Checking for Java: Error! Pausing")
            Threading.Thread.Sleep(15000)
            setTextForTotalProgressBar.Invoke("Checking for Java:")
        ElseIf installAttempt > 2 Then
            Return String.Empty
        End If

        Dim foundExecutable As String = String.Empty

        ' DirSearch matches files only inside subfolders of the starting folder, which includes
        ' the runtime unpacked under the install folder.
        Dim allExecutables As List(Of String) = DirSearch(Environment.GetEnvironmentVariable("appdata"), "java.exe")
        For Each executable As String In allExecutables
            Dim sb As StringBuilder = New StringBuilder()
            ' Both streams are redirected because java writes its -version text to standard error.
            Dim startInfo As ProcessStartInfo = New ProcessStartInfo With {
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .RedirectStandardInput = True,
                .UseShellExecute = False,
                .Arguments = "-version",
                .FileName = executable
            }
            Dim p As [Process] = New [Process] With {
                .StartInfo = startInfo,
                .EnableRaisingEvents = True
            }

            ' Only lines that mention "version" or the Client VM name are kept. They are appended
            ' with no separator, so the buffer reads like: java version "1.8.0_281"Java
            ' HotSpot(TM) Client VM (build ...).
            AddHandler p.OutputDataReceived, New DataReceivedEventHandler(Sub(sender, e)
                                                                              If e.Data IsNot Nothing AndAlso (e.Data.IndexOf("version") <> -1 OrElse e.Data.IndexOf("Java HotSpot(TM) Client VM") <> -1) Then
                                                                                  sb.Append(e.Data)
                                                                              End If
                                                                          End Sub)


            AddHandler p.ErrorDataReceived, New DataReceivedEventHandler(Sub(sender, e)
                                                                             If e.Data IsNot Nothing AndAlso (e.Data.IndexOf("version") <> -1 OrElse e.Data.IndexOf("Java HotSpot(TM) Client VM") <> -1) Then
                                                                                 sb.Append(e.Data)
                                                                             End If
                                                                         End Sub)
            p.Start()
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            ' The parameterless WaitForExit also waits for the asynchronous readers to reach end
            ' of stream, so the buffer is complete before it is parsed.
            p.WaitForExit()
            p.CancelOutputRead()
            p.CancelErrorRead()
            p.Dispose()

            Dim javaInformation As String = sb.ToString()

            ' Splitting the example buffer on quotes gives three parts: "java version ",
            ' "1.8.0_281" and the VM text. Once trimmed, the first part must equal "java version"
            ' exactly, so output starting with any other word is rejected.
            Dim versionArr() As String = javaInformation.Split(""""c)
            If versionArr.Length > 1 AndAlso versionArr(0).Trim().Equals("java version") Then
                Dim versionText As String = versionArr(1)
                Dim splitVersion() As String = versionText.Split("."c)
                Dim javaVersion As Single = 0
                ' Joins the first two dotted numbers and parses them with the invariant culture,
                ' so "1.8.0_281" becomes 1.8 whatever the user's decimal separator is. A failed
                ' parse leaves 0, and that executable is skipped.
                Single.TryParse(splitVersion(0) & "." & splitVersion(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, javaVersion)

                If javaVersion >= MINIMUM_JAVA_VERSION Then
                    ' Only the Client VM is accepted; a runtime at 1.8 or later that reports a
                    ' different VM is passed over.
                    If versionArr(2).StartsWith("Java HotSpot(TM) Client VM") Then
                        setTextForTotalProgressBar.Invoke("Checking for Java:  " & javaVersion.ToString("F2", System.Globalization.CultureInfo.InvariantCulture))
                        foundExecutable = executable
                        Exit For
                    End If
                End If
            End If
        Next

        ' When nothing qualified, the runtime is downloaded and unpacked, and then the whole
        ' search runs again with the next attempt number.
        If foundExecutable.Equals(String.Empty) Then
            InstallJRE(setTextForTotalProgressBar, setValueForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, MINIMUM_JAVA_VERSION.ToString(), jreCheckSum)
            Return CheckAndInstallJava(setTextForTotalProgressBar, setValueForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, jreCheckSum, installAttempt + 1)
        End If

        Return foundExecutable
    End Function

    ''' <summary>
    ''' Checks one line of -version output. If the line contains "version " and quotes a version
    ''' whose major.minor parses to at least MINIMUM_JAVA_VERSION, it returns the given path;
    ''' otherwise it returns Nothing. For example, 'java version "1.8.0_281"' returns the path and
    ''' '"1.6.0_45"' returns Nothing.
    ''' </summary>
    Private Shared Function FoundJavaExecutable(e As DataReceivedEventArgs, javaExecutable As String) As String
        Dim javaExecutableFound As String = Nothing

        If e IsNot Nothing AndAlso e.Data IsNot Nothing AndAlso Not e.Data.IndexOf("version ") = -1 Then

            Dim output() As String = e.Data.Split(""""c)
            Dim versionText As String = String.Empty
            If output.Length > 1 Then
                versionText = output(1)
                Dim splitVersion() As String = versionText.Split("."c)
                Dim versionCheck As String = splitVersion(0) & "." & splitVersion(1)
                Dim foundVersion As Single
                If Single.TryParse(versionCheck, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, foundVersion) Then
                    If foundVersion >= MINIMUM_JAVA_VERSION Then
                        javaExecutableFound = javaExecutable
                    End If
                End If
            End If
        End If

        Return javaExecutableFound
    End Function

    ''' <summary>
    ''' Depth-first recursive search. For each subfolder of sDir it collects matching files directly
    ''' inside that subfolder and then recurses into it, so files in sDir itself are not included. A
    ''' subfolder whose files cannot be listed is logged to the console and skipped, and a failure
    ''' listing sDir returns whatever was gathered so far.
    ''' </summary>
    Private Shared Function DirSearch(sDir As String, fileToSearchFor As String) As List(Of String)
        Dim javaExecutables As List(Of String) = New List(Of String)()
        Try
            For Each d As String In Directory.GetDirectories(sDir)
                Try
                    For Each f As String In Directory.GetFiles(d, fileToSearchFor)

                        javaExecutables.Add(f)
                    Next
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
                Dim foundDirs As List(Of String) = DirSearch(d, fileToSearchFor)
                If foundDirs.Count > 0 Then
                    javaExecutables.AddRange(foundDirs)
                End If

            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

        Return javaExecutables
    End Function

    ''' <summary>
    ''' Entry overload that starts the attempt count at zero.
    ''' </summary>
    Public Shared Function UpdatePosJar(setTextForTotalProgressBar As Action(Of String), progressStepForFileProgressBar As Action(Of Integer), setTextForLabelSpeed As Action(Of String), setTextForLabelPerc As Action(Of String), setTextForLabelDownloaded As Action(Of String), version As String, posCheckSum As String) As Boolean
        Return UpdatePosJar(setTextForTotalProgressBar, progressStepForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, version, posCheckSum, 0)
    End Function

    ''' <summary>
    ''' Makes sure the client distribution zip in the install folder matches posCheckSum,
    ''' downloading and unpacking it when it does not. If the existing zip already matches, nothing
    ''' is downloaded or extracted and the method returns True. A mismatch after download retries at
    ''' once with the next attempt number, and a WebException retries after a 15-second pause.
    ''' Attempt 3 returns False, and so does a ZipException during extraction.
    ''' </summary>
    Public Shared Function UpdatePosJar(setTextForTotalProgressBar As Action(Of String), progressStepForFileProgressBar As Action(Of Integer), setTextForLabelSpeed As Action(Of String), setTextForLabelPerc As Action(Of String), setTextForLabelDownloaded As Action(Of String), version As String, posCheckSum As String, installAttempt As Integer) As Boolean
        If installAttempt < 3 Then
            If Not VerifyCheckSum("pridevel-1.0-SNAPSHOT-distribution.zip", posCheckSum) Then
                Try
                    ' DownloadFile handles its own network errors, so the checksum check that
                    ' follows is what decides whether the download worked.
                    DownloadFile(setTextForTotalProgressBar, progressStepForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, version, "pridevel-1.0-SNAPSHOT-distribution.zip", "Downloading POS Updates")
                    If Not VerifyCheckSum("pridevel-1.0-SNAPSHOT-distribution.zip", posCheckSum) Then
                        setTextForTotalProgressBar.Invoke("Downloading POS Updates: Checksum mismatch!")
                        Return UpdatePosJar(setTextForTotalProgressBar, progressStepForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, version, posCheckSum, installAttempt + 1)
                    End If
                    ' Resetting clears the time left over from the download, so the extraction
                    ' speed counts only extraction time.
                    sw.Reset()
                    setTextForTotalProgressBar.Invoke("Installing POS Updates to  " & version & "...")
                    Using zip As ZipFile = New ZipFile(GetPrideVelInstallDirectory() & "/pridevel-1.0-SNAPSHOT-distribution.zip")
                        AddHandler zip.ExtractProgress, New EventHandler(Of ExtractProgressEventArgs)(Sub(s, e)
                                                                                                         If e.EventType = ZipProgressEventType.Extracting_AfterExtractEntry Then
                                                                                                             ' Speed in kB/s is the bytes extracted so far
                                                                                                             ' divided by elapsed seconds. For example, 2,097,152
                                                                                                             ' bytes after 1 second is 2048 kB/s, which is at
                                                                                                             ' least 1024, so it shows as "2.00 MB/s".
                                                                                                             Dim speed As Single = e.BytesTransferred / 1024.0F / CSng(sw.Elapsed.TotalSeconds)
                                                                                                             Dim currentFileDisplayed As String = ""
                                                                                                             Dim speedText As String = ""
                                                                                                             If e.CurrentEntry IsNot Nothing Then
                                                                                                                 currentFileDisplayed = "Extracting " & e.CurrentEntry.FileName
                                                                                                             End If
                                                                                                             If speed >= 1024 Then
                                                                                                                 speedText = String.Format("{0} MB/s", (speed / 1024.0F).ToString("0.00"))
                                                                                                             Else
                                                                                                                 speedText = String.Format("{0} kB/s", speed.ToString("0.00"))
                                                                                                             End If
                                                                                                             setTextForLabelSpeed.Invoke(speedText)
                                                                                                             setTextForLabelDownloaded.Invoke(currentFileDisplayed)
                                                                                                             ' The percentage counts entries, not bytes: 30 of
                                                                                                             ' 120 entries gives 25%.
                                                                                                             setTextForLabelPerc.Invoke((e.EntriesExtracted / e.EntriesTotal * 100).ToString("N0") & "%")
                                                                                                             progressStepForFileProgressBar.Invoke(CInt(e.EntriesExtracted / e.EntriesTotal * 100))
                                                                                                         End If
                                                                                                     End Sub)
                        sw.Start()
                        Try
                            ' Existing files are overwritten in place, so an update replaces the
                            ' unpacked client without removing it first.
                            zip.ExtractAll(GetPrideVelInstallDirectory(), ExtractExistingFileAction.OverwriteSilently)
                        Catch ex As ZipException
                            Console.[Error].WriteLine(ex.Message)
                            Return False
                        End Try
                    End Using
                    sw.Reset()
                    setTextForTotalProgressBar.Invoke("Installing POS Updates to " & version & "...")


                Catch ex As WebException
                    setTextForTotalProgressBar.Invoke("Downloading POS Updates: Error! Pausing")
                    Threading.Thread.Sleep(15000)
                    setTextForTotalProgressBar.Invoke("Downloading POS Updates:")
                    Return UpdatePosJar(setTextForTotalProgressBar, progressStepForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, version, posCheckSum, installAttempt + 1)
                End Try
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Hashes the named file in the install folder with SHA-256 and compares the lowercase hex
    ''' string to checkSum using an exact, case-sensitive match, so the expected value must be 64
    ''' lowercase hex digits. A missing file returns False, and callers treat that as the signal to
    ''' download.
    ''' </summary>
    Private Shared Function VerifyCheckSum(fileName As [String], checkSum As [String]) As Boolean
        Dim filePath As [String] = GetPrideVelInstallDirectory() & "/" & fileName

        If File.Exists(filePath) Then
            If Not File.Exists(filePath) Then
                Throw New ArgumentException(filePath & " must exist", "filename")
            End If

            Dim myFileCheckSum As [String] = [String].Empty
            Dim myCache As Byte() = Nothing

            Dim sha As HashAlgorithm
            Try
                sha = New SHA256CryptoServiceProvider()
            Catch ex As PlatformNotSupportedException
                ' CNG not supported on Windows XP or Windows Server 2003.
                sha = New SHA256Managed()
            End Try
            Using stream As FileStream = File.Open(filePath, FileMode.Open, FileAccess.Read)
                myCache = sha.ComputeHash(stream)
            End Using
            For Each arraySum As Byte In myCache
                ' Each byte becomes two lowercase hex digits: 10 becomes "0a" and 255 becomes
                ' "ff".
                myFileCheckSum += [String].Format("{0,2:x2}", arraySum)
            Next
            myFileCheckSum = myFileCheckSum.ToLower()

            Return myFileCheckSum.Equals(checkSum)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Downloads the runtime zip, checks it against jreCheckSum, and unpacks it into the install
    ''' folder, where CheckAndInstallJava's next search will look for java.exe. On a mismatch it
    ''' only shows a message and returns, leaving the caller's next attempt to decide what follows.
    ''' The version argument appears only in status text.
    ''' </summary>
    Private Shared Sub InstallJRE(setTextForTotalProgressBar As Action(Of String), progressStepForFileProgressBar As Action(Of Integer), setTextForLabelSpeed As Action(Of String), setTextForLabelPerc As Action(Of String), setTextForLabelDownloaded As Action(Of String), version As String, jreCheckSum As String)
        DownloadFile(setTextForTotalProgressBar, progressStepForFileProgressBar, setTextForLabelSpeed, setTextForLabelPerc, setTextForLabelDownloaded, version, "jre.zip", "Downloading Java")
        If Not VerifyCheckSum("jre.zip", jreCheckSum) Then
            setTextForTotalProgressBar.Invoke("Installing Java " & version & "... Checksum mismatch!")
            Return
        End If

        sw.Reset()
        setTextForTotalProgressBar.Invoke("Installing Java " & version & "...")
        Using zip As ZipFile = New ZipFile(GetPrideVelInstallDirectory() & "/jre.zip")
            AddHandler zip.ExtractProgress, Sub(s, e)
                                                If e.EventType = ZipProgressEventType.Extracting_AfterExtractEntry Then
                                                    ' Uses the same speed and entry-count percentage
                                                    ' computation as the client extraction in
                                                    ' UpdatePosJar.
                                                    Dim speed As Single = e.BytesTransferred / 1024.0F / CSng(sw.Elapsed.TotalSeconds)
                                                    Dim currentFileDisplayed As String = ""
                                                    Dim speedText As String = ""
                                                    If e.CurrentEntry IsNot Nothing Then
                                                        currentFileDisplayed = "Extracting " & e.CurrentEntry.FileName
                                                    End If
                                                    If speed >= 1024 Then
                                                        speedText = String.Format("{0} MB/s", (speed / 1024.0F).ToString("0.00"))
                                                    Else
                                                        speedText = String.Format("{0} kB/s", speed.ToString("0.00"))
                                                    End If
                                                    setTextForLabelSpeed(speedText)
                                                    setTextForLabelDownloaded(currentFileDisplayed)
                                                    setTextForLabelPerc.Invoke((e.EntriesExtracted / e.EntriesTotal * 100).ToString("N0") & "%")
                                                    progressStepForFileProgressBar.Invoke(CInt(e.EntriesExtracted / e.EntriesTotal * 100))
                                                End If
                                            End Sub
            sw.Start()
            ' Unlike UpdatePosJar, this method does not catch a ZipException, so it reaches the
            ' caller.
            zip.ExtractAll(GetPrideVelInstallDirectory(), ExtractExistingFileAction.OverwriteSilently)
        End Using
        sw.Reset()
        setTextForTotalProgressBar.Invoke("Installing Java " & version & "... Done")
    End Sub

    ''' <summary>
    ''' Downloads fileName from the download host into the install folder and blocks the calling
    ''' thread until the asynchronous download finishes, while progress events update the labels. A
    ''' WebException, whether thrown when starting or reported on completion, is caught here: it
    ''' shows "Timed out...", waits 5 seconds and is not rethrown.
    ''' </summary>
    Private Shared Sub DownloadFile(setTextForTotalProgressBar As Action(Of String), progressStepForFileProgressBar As Action(Of Integer), setTextForLabelSpeed As Action(Of String), setTextForLabelPerc As Action(Of String), setTextForLabelDownloaded As Action(Of String), version As String, fileName As String, textForTotalProgressBar As String)
        setTextForTotalProgressBar.Invoke(textForTotalProgressBar.Trim() & " " & version.Trim() & "...")
        Try
            Using client As WebClient = New WebClient()
                ' Used with Monitor to turn the asynchronous download into a blocking call.
                Dim completionLock As Object = New Object()
                Dim downloadError As WebException = Nothing
                ' On completion the stopwatch is reset and any WebException is stored for the
                ' waiting thread before it is woken.
                AddHandler client.DownloadFileCompleted, New AsyncCompletedEventHandler(Sub(s, e)
                                                                                            sw.Reset()
                                                                                            downloadError = TryCast(e.Error, WebException)
                                                                                            SyncLock completionLock
                                                                                                Monitor.Pulse(completionLock)
                                                                                            End SyncLock
                                                                                        End Sub)
                AddHandler client.DownloadProgressChanged, New DownloadProgressChangedEventHandler(Sub(sender, e)
                                                                                                      Dim speed As Single = e.BytesReceived / 1024.0F / CSng(sw.Elapsed.TotalSeconds)

                                                                                                      ' Elapsed time scaled up by the percentage done: 30
                                                                                                      ' seconds at 25 percent gives 120.
                                                                                                      Dim secondsRemaining As Double = (sw.Elapsed.TotalSeconds / e.ProgressPercentage) * 100
                                                                                                      Dim timeText As String = String.Empty
                                                                                                      If secondsRemaining > 0 Then
                                                                                                          ' Splits the figure into hours, minutes and seconds
                                                                                                          ' using Mod. For example, 3725 shows "1 Hours, 2
                                                                                                          ' Minutes,  5 Seconds remaining", because n0 rounds
                                                                                                          ' 1.03 and 2.08 to whole numbers.
                                                                                                          If secondsRemaining > 60 Then
                                                                                                              If secondsRemaining > 3600 Then
                                                                                                                  timeText += (secondsRemaining / 3600).ToString("n0") & " Hours, "
                                                                                                                  secondsRemaining = secondsRemaining Mod 3600
                                                                                                              End If
                                                                                                              timeText += (secondsRemaining / 60).ToString("n0") & " Minutes,  "
                                                                                                              secondsRemaining = secondsRemaining Mod 60
                                                                                                          End If
                                                                                                          timeText += secondsRemaining.ToString("n0") & " Seconds remaining"
                                                                                                      Else
                                                                                                          timeText = "0 seconds"
                                                                                                      End If

                                                                                                      Dim speedText As String = ""
                                                                                                      If speed >= 1024 Then
                                                                                                          speedText = String.Format("{0} MB/s", (speed / 1024.0F).ToString("0.00"))
                                                                                                      Else
                                                                                                          speedText = String.Format("{0} kB/s", speed.ToString("0.00"))
                                                                                                      End If
                                                                                                      setTextForLabelSpeed(speedText)
                                                                                                      progressStepForFileProgressBar(e.ProgressPercentage)
                                                                                                      setTextForLabelPerc(e.ProgressPercentage.ToString() & "%")
                                                                                                      ' Converts byte counts to megabytes, so 5,242,880
                                                                                                      ' bytes shows as "5.00".
                                                                                                      setTextForLabelDownloaded(String.Format("{0} MB / {1} MB", (e.BytesReceived / 1024.0 / 1024.0).ToString("0.00"), (e.TotalBytesToReceive / 1024.0 / 1024.0).ToString("0.00")))
                                                                                                  End Sub)

                sw.Start()
                ' The lock is taken before the download starts. The completion handler's Pulse
                ' therefore cannot run until this thread releases the lock inside Monitor.Wait, so
                ' the signal is never missed.
                SyncLock completionLock
                    client.DownloadFileAsync(New Uri("http://www.vendor-downloads.example/" & fileName), GetPrideVelInstallDirectory() & "/" & fileName)
                    Monitor.Wait(completionLock)
                End SyncLock
                ' A stored WebException is rethrown so the Catch below shows the timeout message.
                ' An error of another type leaves downloadError as Nothing, and the method goes on
                ' to the Done message.
                If downloadError IsNot Nothing Then Throw downloadError

                setTextForTotalProgressBar.Invoke(textForTotalProgressBar & " " & version & "... Done")
            End Using
        Catch ex As WebException
            setTextForLabelDownloaded.Invoke("Timed out...")
            Threading.Thread.Sleep(5000)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a per-user Run registry value, named after this application's product name, that points
    ''' at the ClickOnce application reference in the Start menu Programs folder, so Windows starts
    ''' it at logon. Calling this again overwrites the same value.
    ''' </summary>
    Public Shared Sub RunPrideVelOnStartup()
        Dim programsRootFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
        Dim rk As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        Dim startupKey As String = programsRootFolder & "\jalreRo LLC\AnD POS\AnD POS.appref-ms"
        rk.SetValue(Application.ProductName, startupKey)
    End Sub

    ''' <summary>
    ''' Starts the client jar with the given java.exe from the unpacked distribution folder and
    ''' returns without waiting for it. The splash path ..\splash.png resolves to the image that
    ''' GetRandomImage saves in the install folder. This launcher's own executable path is passed
    ''' after -p inside quotes, so spaces in it survive.
    ''' </summary>
    Public Shared Sub StartPrideVel(javaExecutable As String)
        Dim pos As Process = New Process()

        Dim myProc As Process = Process.GetCurrentProcess()
        Dim myPath As String = myProc.MainModule.FileName

        pos.StartInfo.CreateNoWindow = True
        pos.StartInfo.WorkingDirectory = GetPrideVelInstallDirectory() & "/pridevel-1.0-SNAPSHOT"
        pos.StartInfo.Arguments = "-Dfile.encoding=utf-8 -Djava.library.path=lib\win32 -Xmx1024m -jar -splash:..\splash.png pridevel-1.0-SNAPSHOT-shaded.jar -p """ & myPath & """"
        pos.StartInfo.FileName = javaExecutable
        pos.StartInfo.UseShellExecute = False
        pos.StartInfo.ErrorDialog = True
        pos.Start()
    End Sub

    ''' <summary>
    ''' Returns the fixed folder under roaming application data, creating it first if needed, so
    ''' callers can write into it directly.
    ''' </summary>
    Private Shared Function GetPrideVelInstallDirectory() As String
        If Not Directory.Exists(Path.Combine(Environment.GetEnvironmentVariable("appdata"), "jalreRo")) Then
            Directory.CreateDirectory(Path.Combine(Environment.GetEnvironmentVariable("appdata"), "jalreRo"))
        End If
        Return Path.Combine(Environment.GetEnvironmentVariable("appdata"), "jalreRo")
    End Function

    ''' <summary>
    ''' Requests an image search results page for a randomly chosen topic, sending browser-like
    ''' Accept and User-Agent headers, and returns the HTML. Random.Next excludes its upper bound,
    ''' so the index is 0 to Count - 1.
    ''' </summary>
    Private Shared Function GetHtmlCode() As String
        Dim rand As Random = New Random()
        Dim number As Integer = rand.[Next](0, _topics.Count)
        Dim urlAddress As String = "https://www.google.com/search?q=" & _topics(number) & "&tbm=isch"
        Dim data As String = ""

        Dim request As HttpWebRequest = CType(WebRequest.Create(urlAddress), HttpWebRequest)
        request.Accept = "text/html, application/xhtml+xml, */*"
        request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64; Trident/7.0; rv:11.0) like Gecko"

        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

        Using sr As StreamReader = New StreamReader(response.GetResponseStream())
            data = sr.ReadToEnd()
        End Using

        Return data
    End Function

    ''' <summary>
    ''' Extracts the quoted value after each "ou" key in the HTML. For "ou":"x/a.jpg", searching
    ''' from tagStart + 4 skips the four-character key, finds the quote that opens the value, steps
    ''' past it, and takes the text up to the next quote, giving x/a.jpg. The next search starts
    ''' from that closing quote.
    ''' </summary>
    Private Shared Function GetUrls(ByVal html As String) As List(Of String)
        Dim urls As List(Of String) = New List(Of String)()
        Dim tagStart As Integer = html.IndexOf("""ou""", StringComparison.Ordinal)

        Do While Not tagStart < 0
            tagStart = html.IndexOf("""", tagStart + 4, StringComparison.Ordinal)
            tagStart += 1
            Dim tagEnd As Integer = html.IndexOf("""", tagStart, StringComparison.Ordinal)
            Dim url As String = html.Substring(tagStart, tagEnd - tagStart)
            urls.Add(url)
            tagStart = html.IndexOf("""ou""", tagEnd, StringComparison.Ordinal)
        Loop

        Return urls
    End Function

    ''' <summary>
    ''' Reads the response body as bytes; ReadBytes stops at end of stream, so the array holds the
    ''' whole image up to a cap of 100,000,000 bytes.
    ''' </summary>
    Private Shared Function GetImage(ByVal url As String) As Byte()
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)

        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

        Using binReader As BinaryReader = New BinaryReader(response.GetResponseStream())
            Return binReader.ReadBytes(100000000)
        End Using
    End Function

    ''' <summary>
    ''' Produces splash.png in the install folder for StartPrideVel's splash argument. When the OS
    ''' version has major 5 and a minor above 0, such as 5.1.2600, it reads launcherImage.jpg from
    ''' the current directory; otherwise it downloads the image. Either way the bytes are decoded
    ''' and saved again as PNG.
    ''' </summary>
    Public Shared Sub GetRandomImage()
        Dim imageData() As Byte
        Dim Os As String() = My.Computer.Info.OSVersion.Split("."c)
        If CInt(Os(0)) = 5 And CInt(Os(1)) > 0 Then
            imageData = File.ReadAllBytes("launcherImage.jpg")
        Else
            ' I'm assuming scrapping images from google was against their usage terms.... but 5.1 does not support TLS!!!
            imageData = GetImage("http://vendor-downloads.example/downloads/launcherImage.jpg")
        End If
        ' GDI+ needs the source stream to stay open while the Image is in use, so Save runs inside
        ' the Using block.
        Using ms As MemoryStream = New MemoryStream(imageData)
            Dim objImage As Image = Image.FromStream(ms)
            objImage.Save(GetPrideVelInstallDirectory() & "/splash.png", System.Drawing.Imaging.ImageFormat.Png)
        End Using
    End Sub
End Class

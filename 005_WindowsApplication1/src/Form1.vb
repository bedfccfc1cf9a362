Imports System.Threading
Imports System.Net
Imports System.IO


Public Class Form1

#Region "Homemade Checker"

#Region "Dims"
    Dim url As String = "http://checker.samair.ru/"
    Dim threads As Integer
    Dim timeout As Integer
    Dim threadlist As New List(Of Thread)
    Dim loadedcount As Integer = 0
    Dim triedcount As Integer 'Counts Tries
    Dim remainingcount As Integer 'Counts Remaining
    Dim workingcount As Integer 'Count Working
    Dim anonymouscount As Integer 'Count Anonymous
    Dim elitecount As Integer 'Count Elite
    Dim loadedlist As New List(Of String) 'Dim Loaded List
    Dim workinglist As New List(Of String) 'Dim Working List
    Dim anonymouslist As New List(Of String) 'Dim Anonymous List
    Dim elitelist As New List(Of String) ' Dim Elite List
    Private isstopped As Boolean
    Dim runid As Integer ' Counts runs, so threads of a stopped run stay stopped
#End Region

#Region "Start"
    Private Sub startBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles startBtn.Click

        ' Loading, clearing and settings stay locked so the threads never see the list or thread
        ' count change mid-run.
        startBtn.Enabled = False 'Disable start button
        stopbtn.Enabled = True 'Enable stop button

        ' Lock settings and loading while checking
        settingsPanel.Enabled = False
        loadBtn.Enabled = False
        clearBtn.Enabled = False


        ' Set variables
        threads = threadsNUD.Value ' Set number of threads
        ' The box holds seconds (1 to 20), and the request wants milliseconds: 5 becomes 5000.
        timeout = timeoutNUD.Value * 1000 ' Set timeout in milliseconds

        ' Clear Ips
        workinglist.Clear()
        anonymouslist.Clear()
        elitelist.Clear()
        triedcount = 0 'Reset triedcount
        remainingcount = loadedcount 'Reset remainingcount
        workingcount = 0 'Reset workingcount 
        anonymouscount = 0 'Reset anonymouscount
        elitecount = 0 'Reset elitecount
        isstopped = False
        runid += 1 ' A new run: threads still left from an earlier one record nothing more
        Dim run = runid
        updateTimer.Enabled = True 'Enable updating GUI

        ' Start threads
        For loopcreate = 0 To threads - 1 ' Loop for Thread ID (Creating the threads in a real loop)
            Dim checkThread As New Thread(Sub(num) checkSub(num, run)) ' Create thread for this run
            checkThread.Start(loopcreate)  ' Start thread with its offset
            threadlist.Add(checkThread) ' Add to threadlist
        Next
    End Sub
#End Region

#Region "Check"
    Private Sub checkSub(ByVal num As Integer, ByVal run As Integer)
        For loopStartOffset As Integer = num To loadedcount - 1 Step threads ' Start Loop
            Dim ip As String ' Dim ip
            If loopStartOffset < loadedcount Then ' If we still have proxies to check in the file
                ip = loadedlist(loopStartOffset) ' Set ip to correct line
                Try ' Error checking
                    ' Each line must be "host:port". A line without ":" or with a non-numeric port
                    ' throws here, and the empty Catch counts it as tried but not working.
                    Dim proxy As WebProxy = New WebProxy(ip.Substring(0, ip.IndexOf(":")), CInt(ip.Substring(ip.IndexOf(":") + 1)))
                    Dim request As HttpWebRequest = WebRequest.Create(url)
                    request.Timeout = timeout ' Set timeout
                    request.Proxy = proxy ' Set webrequest's webproxy

                    ' A timeout or refused connection throws here, so a proxy only reaches the
                    ' working list if the page answers through it.
                    Using Response As HttpWebResponse = request.GetResponse() ' Get response (closed, with its stream, at End Using)
                        ' Once Stop is pressed or a new run started, a request that returns late is not recorded.
                        If isstopped OrElse run <> runid Then
                            Exit For
                        Else
                            SyncLock workinglist
                                workingcount += 1 ' Add to working count
                                workinglist.Add(ip) ' Add to working List
                            End SyncLock
                        End If

                        Dim readStream As New IO.StreamReader(Response.GetResponseStream()) ' Read Source
                        Dim source As String = readStream.ReadToEnd() ' Add Source var
                        ' A proxy counts as anonymous when the page does not report the caller's IP.
                        ' Elite is checked only inside this branch, so every elite proxy is also
                        ' anonymous.
                        If Not source.Contains("Your IP is detected") Then ' Anonymous Proxy Rule
                            If isstopped OrElse run <> runid Then
                                Exit For
                            Else
                                SyncLock anonymouslist
                                    anonymouscount += 1 ' Add to Anonymous Count
                                    anonymouslist.Add(ip) ' Add to Anonymous List
                                End SyncLock
                            End If
                            If source.Contains(">high-anonymous (elite) proxy</") Then ' Elite Proxy Rule
                                If isstopped OrElse run <> runid Then
                                    Exit For
                                Else
                                    SyncLock elitelist
                                        elitecount += 1 ' Add to Elite Count
                                        elitelist.Add(ip) ' Add to Elite List
                                    End SyncLock
                                End If
                            End If
                        End If
                    End Using
                Catch
                End Try
                ' Failed proxies are counted too, so remainingcount reaches 0 once every line has
                ' been tried, whatever the result.
                If isstopped OrElse run <> runid Then
                    Exit For
                Else
                    Interlocked.Increment(triedcount) ' Add to tried count
                    Interlocked.Decrement(remainingcount) ' Deduct from remaining count
                End If
            End If
        Next
    End Sub
#End Region

#Region "Complete / Stop"
    Private Sub complete()
        ' Threads are not aborted; each exits once its current request returns and it sees this
        ' flag, or a newer run.
        isstopped = True
        threadlist.Clear()
        stopbtn.Enabled = False 'Disable Stop Button
        startBtn.Enabled = True 'Enable Start Button

        settingsPanel.Enabled = True
        loadBtn.Enabled = True
        clearBtn.Enabled = True


        MessageBox.Show("Stopped / Completed") 'Show Message That Form Is Completed Or Stopped
    End Sub

    Private Sub stopbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles stopbtn.Click
        ' The timer is stopped before complete() so it cannot tick again while the message box is
        ' open.
        updateTimer.Enabled = False 'Disable GUI updating
        complete()
    End Sub
#End Region

#Region "Updating"
    Private Sub updateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updateTimer.Tick
        'update labels
        triedcountLbl.Text = triedcount
        remainingcountLbl.Text = remainingcount
        workingcountLbl.Text = workingcount
        anonymouscountLbl.Text = anonymouscount
        elitecountLbl.Text = elitecount
        ' Completion is found by polling the counter, not by waiting on threads. With nothing
        ' loaded, the first tick completes the run at once.
        If remainingcount <= 0 Then 'If remaining amount of proxies checked = 0 then....
            updateTimer.Enabled = False 'Disable GUI updating
            complete()
        End If
    End Sub
#End Region

#End Region

#Region "Loading/Saving"

#Region "Loading Proxy"
    Private Sub loadBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles loadBtn.Click
        If OFD.ShowDialog = Windows.Forms.DialogResult.OK Then 'If file import is accepted then
            Dim line As String
            Dim file As New StreamReader(OFD.FileName) 'load file

            Do
                line = file.ReadLine() 'read a line
                ' In VB a blank line also equals Nothing, so reading stops at the first blank line
                ' as well as at end of file.
                If line = Nothing Then 'if line is empty then
                    Exit Do 'exit loop
                Else ' else
                    ' Loading adds to the current list; loading twice checks both files.
                    loadedcount += 1
                    loadedlist.Add(line) 'add to loadedlist;
                End If
            Loop

            file.Close() 'close file
            loadedcountLbl.Text = loadedcount
        End If
    End Sub
#End Region

#Region "Clearing Proxy"
    Private Sub clearBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clearBtn.Click
        loadedcount = 0
        loadedlist.Clear()
        loadedcountLbl.Text = loadedcount
    End Sub
#End Region

#Region "Saving"

#Region "Save Working"
    Private Sub saveworkingBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles saveworkingBtn.Click
        If SFD.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' An existing file is overwritten, not appended to.
            Dim file As New StreamWriter(SFD.FileName)
            SyncLock workinglist
                For Each item In workinglist
                    file.WriteLine(item)
                Next
            End SyncLock
            file.Close()
        End If
    End Sub
#End Region

#Region "Save Anonymous"
    Private Sub saveanonymousBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles saveanonymousBtn.Click
        If SFD.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim file As New StreamWriter(SFD.FileName)
            SyncLock anonymouslist
                For Each item In anonymouslist
                    file.WriteLine(item)
                Next
            End SyncLock
            file.Close()
        End If
    End Sub
#End Region

#Region "Save Elite"
    Private Sub saveeliteBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles saveeliteBtn.Click
        If SFD.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim file As New StreamWriter(SFD.FileName)
            SyncLock elitelist
                For Each item In elitelist
                    file.WriteLine(item)
                Next
            End SyncLock
            file.Close()
        End If
    End Sub
#End Region

#End Region

#End Region

End Class

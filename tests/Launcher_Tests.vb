'Tests of the launcher's jobs: Sub Main run in-process from a fresh install folder, against the update-server stand-in on 127.0.0.1
Public Class Update_Server_Fixture
    Implements IDisposable
    ''' <summary>
    ''' The GUID in "N" format gives 32 hex digits without hyphens, so each fixture gets its own
    ''' folder. It holds the served folder and every install folder, and Dispose deletes it all at
    ''' once.
    ''' </summary>
    Public Test_Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "ParaMESH_Tests_" & Guid.NewGuid().ToString("N"))
    Public Requests As New List(Of String)    'Request lines the stand-in printed
    Private Obj_Server As New Process
    ''' <summary>
    ''' Run_Answering adds to this queue and the background STA thread started in New takes from it.
    ''' CompleteAdding in Dispose ends that thread's loop.
    ''' </summary>
    Private Obj_Actions As New Concurrent.BlockingCollection(Of Action)   'Run one after another on one thread, as the program's main thread (Mono's WinForms posts to the first thread that used it)

    Public Sub New()
        ' Binding to port 0 lets the system choose an unused port. The listener is stopped right
        ' after its port is read, so the server process can bind that port.
        Dim Obj_Port As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)    'Find a free port
        Obj_Port.Start()
        Dim Port As Integer = CType(Obj_Port.LocalEndpoint, System.Net.IPEndPoint).Port
        Obj_Port.Stop()
        IO.Directory.CreateDirectory(IO.Path.Combine(Test_Folder, "served"))
        Dim Serving As New Threading.ManualResetEvent(False)
        With Obj_Server.StartInfo
            .FileName = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Update_Server.exe")
            .Arguments = """" & IO.Path.Combine(Test_Folder, "served") & """ " & Port
            .UseShellExecute = False
            .RedirectStandardOutput = True
        End With
        ' Every line the server prints lands in Requests, including its first "Serving ..." line,
        ' which also sets Serving. Each test's constructor clears Requests, so tests see only
        ' lines of the form "GET /path 200 OK".
        AddHandler Obj_Server.OutputDataReceived, Sub(sender, e)
                                                     If e.Data Is Nothing Then Return
                                                     SyncLock Requests
                                                         Requests.Add(e.Data)
                                                     End SyncLock
                                                     Serving.Set()
                                                 End Sub
        Obj_Server.Start()
        Obj_Server.BeginOutputReadLine()
        Serving.WaitOne(10000)  'Until the stand-in says it is serving
        ' This is set for the whole test process, so the in-process launcher's HTTP requests go to
        ' the local server. The server reduces the absolute URL a proxy receives to its path.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & Port)    'As the README's start command sets it
        Dim Obj_Thread As New Threading.Thread(
            Sub()
                For Each Next_Action As Action In Obj_Actions.GetConsumingEnumerable()
                    Next_Action()
                Next
            End Sub) With {.IsBackground = True}
        ' Windows Forms and message boxes need a single-threaded apartment, and the apartment
        ' state must be set before Start.
        Obj_Thread.SetApartmentState(Threading.ApartmentState.STA)
        Obj_Thread.Start()
    End Sub

    'Runs the action on the main thread, answering each message box with the named button (else its first); returns each box's title and buttons
    Public Function Run_Answering(ByVal Action As Action, ByVal Answer As String) As List(Of String)
        Dim Asked As New List(Of String)
        Dim Error_Seen As Exception = Nothing
        Dim Action_Done As New Threading.ManualResetEvent(False)
        Obj_Actions.Add(
            Sub()
                ' The timer is created on the queue thread, so its Tick runs in that thread's
                ' message loop, including the modal loop a message box runs. For example, a box
                ' titled ParaMESH with Yes and No, answered "No", adds "ParaMESH: Yes No" and
                ' clicks No.
                Dim Obj_Timer As New Timer With {.Interval = 100}   'Ticks inside the message box's modal loop
                AddHandler Obj_Timer.Tick,
                    Sub()
                        For Each Obj_Form As Form In Application.OpenForms.Cast(Of Form)().ToList()
                            Dim Buttons As List(Of Button) = Obj_Form.Controls.OfType(Of Button)().ToList()
                            If Buttons.Count > 0 Then
                                Asked.Add(Obj_Form.Text & ": " & String.Join(" ", Buttons.Select(Function(Obj_Button) Obj_Button.Text)))
                                ' If with two arguments falls back to Buttons(0) when no button's
                                ' text equals Answer. With Answer "OK" and buttons Yes and No,
                                ' that clicks Yes.
                                Call If(Buttons.FirstOrDefault(Function(Obj_Button) Obj_Button.Text = Answer), Buttons(0)).PerformClick()
                            End If
                        Next
                    End Sub
                Obj_Timer.Start()
                Try
                    ' The exception is kept and rethrown on the calling thread after Action_Done,
                    ' so a failed assertion inside the action fails the test instead of ending the
                    ' queue thread.
                    Action()
                Catch ex As Exception
                    Error_Seen = ex
                End Try
                ' The timer is disposed before signalling, so no tick from this action can click a
                ' box shown by the next action.
                Obj_Timer.Dispose()
                Action_Done.Set()
            End Sub)
        ' Asked is read only after the action has finished, so there are no concurrent writes to
        ' it.
        Action_Done.WaitOne()
        If Error_Seen IsNot Nothing Then Throw Error_Seen
        Return Asked
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Obj_Actions.CompleteAdding()
        Obj_Server.Kill()
        ' Each test's constructor sets the working directory to an install folder inside
        ' Test_Folder, so it is moved out before that folder is deleted.
        IO.Directory.SetCurrentDirectory(IO.Path.GetTempPath())
        IO.Directory.Delete(Test_Folder, True)
    End Sub
End Class

Public Class Launcher_Tests
    Implements IClassFixture(Of Update_Server_Fixture)
    Private ReadOnly Obj_Server As Update_Server_Fixture
    Private ReadOnly Install_Folder, Update_Folder As String
    ''' <summary>
    ''' This counter is shared because xUnit creates a new instance for each test while the fixture
    ''' is shared across the class. Folders are named install1, install2, and so on.
    ''' </summary>
    Private Shared Test_Count As Integer

    Public Sub New(ByVal Server As Update_Server_Fixture)
        Obj_Server = Server
        Test_Count += 1
        Install_Folder = IO.Path.Combine(Server.Test_Folder, "install" & Test_Count)   'Fresh install folder with 1.0 installed
        IO.Directory.CreateDirectory(Install_Folder)
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ParaMESH_IO.exe"), IO.Path.Combine(Install_Folder, "ParaMESH_IO.exe"))
        IO.File.WriteAllText(IO.Path.Combine(Install_Folder, "ParaMESH_Start.txt"), "1.0")
        ' ParaMESH_IO.exe writes its log relative to its working directory, so Log_Lines finds the
        ' log in the install folder only if the program starts there.
        IO.Directory.SetCurrentDirectory(Install_Folder)
        ' This folder is served under the URL path /paramesh/update/, as the expected request
        ' lines show.
        Update_Folder = IO.Path.Combine(Server.Test_Folder, "served", "paramesh", "update")
        If IO.Directory.Exists(Update_Folder) Then IO.Directory.Delete(Update_Folder, True)  'Fresh served folder
        IO.Directory.CreateDirectory(Update_Folder)
        SyncLock Server.Requests
            Server.Requests.Clear()
        End SyncLock
    End Sub

    Private Sub Serve(ByVal Version As String, ByVal With_Update As Boolean)    'Serve a newest version number, and the stand-in as its update
        IO.File.WriteAllText(IO.Path.Combine(Update_Folder, "ParaMESH_Start.txt"), Version)
        ' The copy logs the name it was started as. Test
        ' Update_Accepted_Runs_It_Then_Starts_ParaMESH_IO expects that name to be
        ' ParaMESH_Update.exe, not the served name.
        If With_Update Then IO.File.Copy(IO.Path.Combine(Install_Folder, "ParaMESH_IO.exe"), IO.Path.Combine(Update_Folder, "ParaMESH_Update." & Version))
    End Sub

    Private Function Log_Lines(ByVal Awaited As Integer) As String()   'The stand-in's log lines in the install folder, once as many as awaited are there (none awaited: after 3 s)
        Dim Log_File As String = IO.Path.Combine(Install_Folder, "ParaMESH_IO.log")
        Dim Obj_Watch As Stopwatch = Stopwatch.StartNew()
        ' With Awaited 0, an existing log ends the wait at once because no length is below 0. A
        ' missing log makes it wait the full 3 s, so a late process can still write. With Awaited
        ' 2 and one line, polling continues every 100 ms for up to 10 s.
        While Obj_Watch.ElapsedMilliseconds < If(Awaited = 0, 3000, 10000) AndAlso (Not IO.File.Exists(Log_File) OrElse IO.File.ReadAllLines(Log_File).Length < Awaited)
            Threading.Thread.Sleep(100)
        End While
        ' A missing log yields an empty array, which Assert.Empty accepts.
        Return If(IO.File.Exists(Log_File), IO.File.ReadAllLines(Log_File), New String() {})
    End Function

    <Fact>
    Public Sub Missing_Version_File_Starts_Nothing()
        IO.File.Delete(IO.Path.Combine(Install_Folder, "ParaMESH_Start.txt"))
        Serve("2.0", True)
        Assert.Empty(Obj_Server.Run_Answering(AddressOf Main, "Yes"))
        Assert.Empty(Log_Lines(0))
        Assert.Empty(Obj_Server.Requests)
    End Sub

    <Fact>
    Public Sub No_Newer_Version_Starts_ParaMESH_IO()
        ' A version that is not a number should behave like an equal one: no question is asked and
        ' only ParaMESH_IO.exe starts.
        For Each Version As String In {"1.0", "not a number"}
            Serve(Version, False)
            Assert.Empty(Obj_Server.Run_Answering(AddressOf Main, "No"))
            Assert.Contains("ParaMESH_IO.exe in " & Install_Folder, Assert.Single(Log_Lines(1)))
            ' Deleting the log lets Assert.Single see only the next iteration's line.
            IO.File.Delete(IO.Path.Combine(Install_Folder, "ParaMESH_IO.log"))  'Before the next start writes to it
        Next
    End Sub

    <Fact>
    Public Sub Update_Declined_Starts_ParaMESH_IO()
        Serve("2.0", True)
        Assert.Equal({"ParaMESH: Yes No"}, Obj_Server.Run_Answering(AddressOf Main, "No"))
        Assert.Contains("ParaMESH_IO.exe in " & Install_Folder, Assert.Single(Log_Lines(1)))
        Assert.Equal({"GET /paramesh/update/ParaMESH_Start.txt 200 OK"}, Obj_Server.Requests)
    End Sub

    <Fact>
    Public Sub Update_Accepted_Runs_It_Then_Starts_ParaMESH_IO()
        Serve("2.0", True)
        Assert.Equal({"ParaMESH: Yes No"}, Obj_Server.Run_Answering(AddressOf Main, "Yes"))
        Dim Lines As String() = Log_Lines(2)
        Assert.Equal(2, Lines.Length)
        Assert.Contains("ParaMESH_Update.exe in " & Install_Folder, Lines(0))    'The update ran in the install folder, before ParaMESH_IO.exe
        Assert.Contains("ParaMESH_IO.exe in " & Install_Folder, Lines(1))
        ' Contains is used rather than Equal because the ParaMESH_Start.txt request is also
        ' recorded.
        Assert.Contains("GET /paramesh/update/ParaMESH_Update.2.0 200 OK", Obj_Server.Requests)
        Assert.False(IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) & "\ParaMESH_Update.exe"))  'Downloaded file deleted
    End Sub

    <Fact>
    Public Sub Missing_Update_File_Reports_Failure()
        Serve("2.0", False)
        ' After Yes, the failed download shows a second box with only OK. No log within 3 s means
        ' that neither the update nor ParaMESH_IO.exe was started.
        Assert.Equal({"ParaMESH: Yes No", "ParaMESH: OK"}, Obj_Server.Run_Answering(AddressOf Main, "Yes"))
        Assert.Empty(Log_Lines(0))
    End Sub

    <Fact>
    Public Sub Wait_Window_Refuses_To_Close_While_Its_Worker_Is_Busy()
        Dim Worker_Released As New Threading.ManualResetEvent(False)
        Dim Open_While_Busy, Open_When_Done As Boolean
        Dim Asked As List(Of String) = Obj_Server.Run_Answering(
            Sub()
                Dim Obj_Wait As New ParaMESH_Wait
                ' This extra DoWork handler blocks the worker until it is released, so IsBusy
                ' stays true when the first Close is called.
                AddHandler Obj_Wait.Ext_Update.DoWork, Sub() Worker_Released.WaitOne()    'Keep the worker busy after the update has run
                Obj_Wait.Show()
                Obj_Wait.Ext_Update.RunWorkerAsync(IO.Path.Combine(Install_Folder, "ParaMESH_IO.exe"))
                ' Closing a shown, non-modal form disposes it, so IsDisposed tells whether the
                ' Close went through. The refusal's message box is answered by Run_Answering and
                ' becomes the single Asked entry.
                Obj_Wait.Close()
                Open_While_Busy = Not Obj_Wait.IsDisposed
                Worker_Released.Set()
                ' DoEvents pumps this thread's messages so the worker's completion can be handled
                ' here. IsBusy stays true until then.
                While Obj_Wait.Ext_Update.IsBusy
                    Application.DoEvents()
                End While
                Obj_Wait.Close()
                Open_When_Done = Not Obj_Wait.IsDisposed
            End Sub, "OK")
        Assert.EndsWith(": OK", Assert.Single(Asked))    '"Please wait for the process to complete."
        Assert.True(Open_While_Busy)
        Assert.False(Open_When_Done)
    End Sub
End Class

Imports System.Diagnostics
Imports System.IO
Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: one UI thread for the forms, the stand-in server (NOTIFICATIONS_SERVER,
''' started by .ci/run), the program's registry settings and copies of the program to start.
''' </summary>
Public NotInheritable Class TestHost
    Public Shared ReadOnly ServerUrl As String = If(Environment.GetEnvironmentVariable("NOTIFICATIONS_SERVER"), "http://127.0.0.1:5080")
    Private Shared ReadOnly Host As Control = StartUiThread()

    Private Shared Function StartUiThread() As Control
        Dim created As New Threading.Tasks.TaskCompletionSource(Of Control)
        Dim uiThread As New Thread(Sub()
                                       Dim control As New Control()
                                       Dim handle As IntPtr = control.Handle
                                       created.SetResult(control)
                                       Application.Run()
                                   End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        Return created.Task.Result
    End Function

    Public Shared Function OnUi(Of T)(f As Func(Of T)) As T
        Return CType(Host.Invoke(f), T)
    End Function

    Public Shared Sub OnUi(action As Action)
        Host.Invoke(action)
    End Sub

    ''' <summary>Runs the action on the UI thread without waiting, for what opens a modal dialog.</summary>
    Public Shared Sub PostToUi(action As Action)
        Host.BeginInvoke(action)
    End Sub

    Public Shared Sub WaitFor(what As String, condition As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > deadline Then Assert.Fail("Timed out waiting for " & what)
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>The hub calls that the stand-in server logged, one a line.</summary>
    Public Shared Function ServerLog() As String()
        Return New WebClient().DownloadString(ServerUrl & "/log").Split(ControlChars.Lf)
    End Function

    Public Shared Function LogCount(linePrefix As String) As Integer
        Return ServerLog().Count(Function(line) line.StartsWith(linePrefix))
    End Function

    Public Shared Sub Send(pathAndQuery As String, Optional body As String = "")
        Call New WebClient().UploadString(ServerUrl & pathAndQuery, "POST", body)
    End Sub

    Public Shared Function LogHas(method As String, deviceId As String) As Boolean
        Return LogCount(method & " [""" & deviceId & """") > 0
    End Function

    ''' <summary>The program's own settings in the registry, as a user or an installer sets them.</summary>
    Public Shared Function SetDevice(serverUrl As String) As String
        Dim deviceId As String = "TEST-" & Guid.NewGuid().ToString("N")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DalreVexDesktop", "SERVERURL", serverUrl)
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DalreVexDesktop", "DEVICEID", deviceId)
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DalreVexDesktop", "GROUPS", "testers")
        Return deviceId
    End Function

    ''' <summary>Creates and shows Form1 on the UI thread, as the start does, and waits until it registered.</summary>
    Public Shared Function StartForm(serverUrl As String, Optional waitForRegister As Boolean = True) As Form1
        Dim deviceId As String = SetDevice(serverUrl)
        Dim form As Form1 = OnUi(Function()
                                     Dim f As New Form1()
                                     f.Show()
                                     Return f
                                 End Function)
        If waitForRegister Then WaitFor("Register of " & deviceId, Function() LogHas("Register", deviceId))
        Return form
    End Function

    Public Shared Sub StopForm(form As Form1)
        OnUi(Sub()
                 If form.connection IsNot Nothing Then form.connection.Stop()
                 If form.coreconnection IsNot Nothing Then form.coreconnection.StopAsync().Wait()
                 form.Dispose()
             End Sub)
    End Sub

    Public Shared Function OpenForms() As List(Of Form)
        Return OnUi(Function() Application.OpenForms.Cast(Of Form)().ToList())
    End Function

    ''' <summary>Answers a dialog that is open on the UI thread: types the text into its box, if given, and clicks the button.</summary>
    Public Shared Sub AnswerDialog(button As String, Optional text As String = Nothing)
        WaitFor("a dialog with " & button, Function() OnUi(Function()
                                                                Dim controls = Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is Form1 AndAlso Not TypeOf f Is AlertForm).SelectMany(Function(f) AllControls(f)).ToList()
                                                                Dim target = controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = button)
                                                                If target Is Nothing Then Return False
                                                                If text IsNot Nothing Then controls.OfType(Of TextBox)().Single().Text = text
                                                                target.PerformClick()
                                                                Return True
                                                            End Function))
    End Sub

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>A copy of the program in a folder of its own, with settings.ini beside it.</summary>
    Public Shared Function CopyProgram(settings As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "notifications-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each file As String In Directory.GetFiles(Path.GetDirectoryName(GetType(Form1).Assembly.Location))
            IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        IO.File.WriteAllText(Path.Combine(folder, "settings.ini"), settings)
        Return folder
    End Function

    Public Shared Function StartProgram(folder As String, Optional arguments As String = "") As Process
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(folder, "Notifications.exe") & """ " & arguments) With {.UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(start)
    End Function
End Class

Imports System.Diagnostics
Imports System.IO
Imports Notifications.Tests.TestHost

''' <summary>The program as a user starts it: a copy of Notifications.exe with settings.ini beside it.</summary>
Public Class ProgramTests

    ''' <summary>
    ''' Copies the program with a settings.ini naming the server hub and a new device, sets server
    ''' parameters before the program starts, starts it, and runs the test only after the server
    ''' logs its Register. The Finally ends the process, waits for it to exit, resets Exit and
    ''' PanicEnabled on the server and removes the copy.
    ''' </summary>
    Private Shared Sub WithProgram(params As String, test As Action(Of Process, String, String), Optional arguments As String = "")
        ' A new id on each run means that log lines from earlier runs never satisfy LogHas.
        Dim deviceId As String = "INI-" & Guid.NewGuid().ToString("N")
        Dim folder As String = CopyProgram("SERVERURL=" & ServerUrl & "/notificationhub" & vbLf & "DEVICEID=" & deviceId & vbLf)
        ' The parameters are sent before the start, so they are already in place when the program
        ' registers.
        Send("/send/params?" & params)
        Dim program As Process = StartProgram(folder, arguments)
        Try
            ' Waits up to 60 seconds, longer than the default 20, because a new process has to
            ' start first.
            WaitFor("Register of " & deviceId, Function() LogHas("Register", deviceId), 60)
            test(program, folder, deviceId)
        Finally
            If Not program.HasExited Then program.Kill()
            ' The process has ended by the time its folder is deleted.
            program.WaitForExit()
            Send("/send/params?Exit=False&PanicEnabled=False")
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ServerExitDisconnectsAndEndsTheProgram()
        WithProgram("PanicEnabled=False", Sub(program, folder, deviceId)
                                              ' Exit=True is expected to make the program send
                                              ' DisconnectMe and then end on its own within 30
                                              ' seconds.
                                              Send("/send/params?Exit=True")
                                              WaitFor("DisconnectMe", Function() LogHas("DisconnectMe", deviceId))
                                              Assert.True(program.WaitForExit(30000))
                                          End Sub)
    End Sub

    <Fact>
    Public Sub PanicFromASecondStartReachesTheServer()
        WithProgram("PanicEnabled=True", Sub(program, folder, deviceId)
                                             ' A second start in the same folder reads the same
                                             ' settings.ini. It must end within 30 seconds, and
                                             ' the Panic is logged under the first program's
                                             ' device id.
                                             Dim second As Process = StartProgram(folder, "panic")
                                             Assert.True(second.WaitForExit(30000))
                                             WaitFor("Panic", Function() LogHas("Panic", deviceId))
                                         End Sub)
    End Sub

    <Fact>
    Public Sub PanicAtStartWaitsUntilTheServerEnablesIt()
        WithProgram("PanicEnabled=False", Sub(program, folder, deviceId)
                                              ' The program was started with "panic" while
                                              ' PanicEnabled is False. After a second, no Panic
                                              ' may be logged; only after the server enables it
                                              ' does one arrive.
                                              Thread.Sleep(1000)
                                              Assert.False(LogHas("Panic", deviceId))
                                              Send("/send/params?PanicEnabled=True")
                                              WaitFor("Panic", Function() LogHas("Panic", deviceId))
                                          End Sub, "panic")
    End Sub
End Class

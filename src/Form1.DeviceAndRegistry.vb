' Gathers machine details and stored settings for the form, and controls whether the window can be
' moved. WMI queries supply the manufacturer, model and system UUID, and DNS supplies the IPv4
' addresses. Group and profile values come from fields when those are set, and otherwise from the
' registry through ReadRegistryValue, which checks the current-user key before the local-machine
' key. The network callbacks set AddressChanged and enable DelayedStartTimer. The Run-key helpers
' back the launch-at-startup menu item, WriteLog appends to a daily file under a shared lock, and
' WndProc blocks moving the window while Moveable is False.
Imports System.Management
Imports System.Timers
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq.Enumerable
Imports System.Security.Cryptography
Imports System.Text
Imports System.Diagnostics
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.AspNetCore.SignalR.Client
Imports Microsoft.AspNetCore.Http.Connections
Imports Microsoft.AspNetCore.Http.Connections.Client
Imports Microsoft.AspNet.SignalR.Client
Imports System.ComponentModel


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Set to True by NetworkAddressChangedCallback; nothing in this part of the class clears it.
    ''' </summary>
    Private AddressChanged As Boolean
    ''' <summary>
    ''' When non-empty, this value takes precedence over the GROUPS registry value in GetGroups.
    ''' </summary>
    Private filegroups As String
    Private fileadditionalgroups As String
    Private fileprofile As String
    Private DeviceProperties As Dictionary(Of String, String)

    ''' <summary>
    ''' Backing field for Moveable; it defaults to False, so WndProc starts out blocking window
    ''' moves.
    ''' </summary>
    Private bMoveable As Boolean
    ''' <summary>
    ''' Shared, so every caller on every thread takes turns appending to the same log file.
    ''' </summary>
    Private Shared LogLock As New Object

    Friend WithEvents WebBrowser1 As WebBrowser
    Friend WithEvents ButtonPanel As Panel
    Friend WithEvents LaunchAtStartupToolStripMenuItem As ToolStripMenuItem
    Public WithEvents CloseButton As Button
    Public WithEvents DelayedStartTimer As Timers.Timer


    ''' <summary>
    ''' Walks every Win32_ComputerSystem instance and keeps the manufacturer of the last one read.
    ''' It returns "" if the query itself fails.
    ''' </summary>
    Public Function GetManufacturer() As String
        Dim Manufacturer As String = ""

        Try
            Dim s As New ManagementObjectSearcher("SELECT * FROM Win32_ComputerSystem")
            For Each o As ManagementBaseObject In s.Get()
                Try
                    ' A missing property makes ToString throw. That error is logged and the value
                    ' from any earlier instance is kept.
                    Manufacturer = o("manufacturer").ToString()
                Catch ex As Exception
                    WriteLog("Exception accessing device_manufacturer: " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            WriteLog("Exception while accessing management object searcher: " & ex.Message)
        End Try

        Return Manufacturer
    End Function

    ''' <summary>
    ''' Works the same way as GetManufacturer but reads the model property.
    ''' </summary>
    Public Function GetModel() As String

        Dim Model As String = ""

        Try
            Dim s As New ManagementObjectSearcher("SELECT * FROM Win32_ComputerSystem")
            For Each o As ManagementBaseObject In s.Get()
                Try
                    Model = o("model").ToString()
                Catch ex As Exception
                    WriteLog("Exception accessing device_model: " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            WriteLog("Exception while accessing management object searcher: " & ex.Message)
        End Try

        Return Model
    End Function

    Public Function GetIPAddresses() As String

        GetIPAddresses = ""
        Try
            Dim readAddresses As New List(Of String)
            Dim ipAddr As String
            Dim strHostName As String = Dns.GetHostName()
            For Each hostAddr As IPAddress In Dns.GetHostEntry(strHostName).AddressList
                Try
                    If hostAddr.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                        ipAddr = hostAddr.ToString()
                        ' Hosts can list the same address more than once, so repeats are dropped
                        ' before joining.
                        If Not readAddresses.Contains(ipAddr) Then
                            readAddresses.Add(ipAddr)
                            ' The comma goes before the second and later entries only, so there is
                            ' no leading or trailing separator.
                            If Not GetIPAddresses = "" Then
                                GetIPAddresses = GetIPAddresses & ","
                            End If
                            GetIPAddresses = GetIPAddresses & ipAddr
                        End If
                    End If
                Catch ex As Exception
                    WriteLog("Exception registering device_ipaddress: " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            WriteLog("Exception trying to access device IP address list: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Has no declared return type, so it returns Object holding a String. In VB an unset (Nothing)
    ''' field compares equal to "", so an unset field also falls through to the registry.
    ''' </summary>
    Public Function GetGroups() 'first we check for group in file and return that
        'then registry
        Try
            If filegroups = "" Then
                If ReadRegistryValue("GROUPS") = "" Then
                    Return ""
                Else
                    ' The registry is read a second time here rather than reusing the first
                    ' result.
                    Return ReadRegistryValue("GROUPS")
                End If
            Else
                Return filegroups
            End If


        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same precedence as GetGroups: the field first, then the ADDITIONALGROUPS registry value,
    ''' then "".
    ''' </summary>
    Public Function GetAdditionalGroups() 'first we check for group in file and return that
        'then registry
        Try
            If fileadditionalgroups = "" Then
                If ReadRegistryValue("ADDITIONALGROUPS") = "" Then
                    Return ""
                Else
                    Return ReadRegistryValue("ADDITIONALGROUPS")
                End If
            Else
                Return fileadditionalgroups
            End If


        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same precedence as GetGroups, using the field first and then the PROFILE registry value.
    ''' </summary>
    Public Function GetProfile() 'first we check for profile in file and return that
        'then registry
        Try
            If fileprofile = "" Then
                If ReadRegistryValue("PROFILE") = "" Then
                    Return ""
                Else
                    Return ReadRegistryValue("PROFILE")
                End If
            Else
                Return fileprofile
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the UUID of the first Win32_ComputerSystemProduct instance. It returns "" when there
    ''' are no instances or when the query or property read throws.
    ''' </summary>
    Public Function GetMotherboardID() As String
        Try
            Dim result As String = ""
            Dim managementObjectQuery As ManagementObjectCollection
            Dim managementObject As ManagementObject

            managementObjectQuery = New ManagementClass("Win32_ComputerSystemProduct").GetInstances()
            For Each managementObject In managementObjectQuery
                result = managementObject.Properties("UUID").Value.ToString
                Exit For
            Next

            Return result
        Catch ex As Exception
            WriteLog("Error = DisplayAlert - " & ex.Message & " - " & ex.StackTrace)
            Return ""
        End Try


    End Function
    ''' <summary>
    ''' Any address change marks AddressChanged and enables the delayed-start timer, so follow-up
    ''' work waits for the timer instead of running here.
    ''' </summary>
    Private Sub NetworkAddressChangedCallback(sender As Object, e As EventArgs)
        'Anything we do when the network address changes should be handled here.
        AddressChanged = True
        If DelayedStartTimer.Enabled = False Then
            DelayedStartTimer.Enabled = True
        End If

        WriteLog("IP Address Change - Registering new device info and delay restarting connection")
    End Sub

    ''' <summary>
    ''' Only a network that becomes available enables the timer. Losing the network is just logged.
    ''' </summary>
    Private Sub NetworkAvailabilityChangedCallback(sender As Object, e As NetworkAvailabilityEventArgs)
        If e.IsAvailable = True Then
            If DelayedStartTimer.Enabled = False Then
                DelayedStartTimer.Enabled = True
            End If
            WriteLog("Starting connection because network now available.")
        Else
            WriteLog("Operating system reporting that network not available.")
        End If
    End Sub

    ''' <summary>
    ''' Has no declared return type. A missing key or value in the current-user hive reads as empty,
    ''' which triggers the local-machine lookup, so a per-user value wins over a machine-wide one.
    ''' </summary>
    Public Function ReadRegistryValue(name As String)
        Dim Result As String = ""

        Try
            Result = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DalreVexDesktop", name, ""))
        Catch
            'Just in case it doesn't exist
        End Try

        If Result = "" Then
            Try
                Result = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\DalreVexDesktop", name, ""))
            Catch ex As Exception
                WriteLog("Exception while trying to read registrying value for " & name & ": " & ex.Message & ".")
            End Try
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Returns True if either hive accepted the write. The local-machine attempt happens only when
    ''' the current-user write throws, which usually means it lacks permission.
    ''' </summary>
    Public Function WriteRegistryValue(name As String, value As String) As Boolean
        Dim Result As Boolean = False

        Try
            ' CreateSubKey opens the key if it already exists, so this step is harmless when the
            ' key is present.
            My.Computer.Registry.CurrentUser.CreateSubKey("Software\DalreVexDesktop")
        Catch
            'Just in case it already exists
        End Try

        Try
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DalreVexDesktop", name, value)
            Result = True
        Catch
            'Just in case it doesn't work because of no permissions
        End Try

        If Result = False Then
            Try
                My.Computer.Registry.LocalMachine.CreateSubKey("Software\DalreVexDesktop")
            Catch
                'Just in case it already exists
            End Try

            Try
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\DalreVexDesktop", name, value)
                Result = True
            Catch
                'Just in case it doesn't work because of no permissions
            End Try
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Reports True when a Run entry named after the product exists in either hive. Because And
    ''' evaluates both sides, both hives are always opened. A Run key missing from either hive makes
    ''' OpenSubKey return Nothing, and the resulting exception reports False.
    ''' </summary>
    Public Function AutoStart() As Boolean
        Try
            If My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", False).GetValue(Application.ProductName) Is Nothing And My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", False).GetValue(Application.ProductName) Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A DISABLEAUTORUN value of "true" (in any case) blocks registration. Otherwise it tries the
    ''' machine-wide Run key first and the per-user one only if that throws. It returns True even
    ''' when both writes fail, so the result reflects only the policy check.
    ''' </summary>
    Public Function AutoStartEnable() As Boolean
        If LCase(ReadRegistryValue("DISABLEAUTORUN")) = "true" Then
            Return False
        Else
            Try
                My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True).SetValue(Application.ProductName, Application.ExecutablePath)
            Catch
                Try
                    My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True).SetValue(Application.ProductName, Application.ExecutablePath)
                Catch

                End Try
            End Try

            Return True
        End If
    End Function

    ''' <summary>
    ''' The per-user entry is attempted only when the machine-wide delete throws, for example when
    ''' access is denied or the value is absent. It always returns True.
    ''' </summary>
    Public Function AutoStartDisable() As Boolean
        Try
            My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True).DeleteValue(Application.ProductName)
        Catch
            Try
                My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True).DeleteValue(Application.ProductName)
            Catch

            End Try
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Chooses the action from the current registry state, not from the menu's check mark. The
    ''' check mark is set whether or not the registry change succeeded.
    ''' </summary>
    Private Sub LaunchAtStartupToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LaunchAtStartupToolStripMenuItem.Click
        If AutoStart() = True Then
            AutoStartDisable()
            LaunchAtStartupToolStripMenuItem.Checked = False
        Else
            AutoStartEnable()
            LaunchAtStartupToolStripMenuItem.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Writes to the console first, then appends to a file in a subfolder of local application
    ''' data. The day's file name uses unpadded numbers, so month three gives "-3-" rather than
    ''' "-03-". AppendText does not create folders, and any failure is swallowed.
    ''' </summary>
    Public Shared Sub WriteLog(LogText As String)
        Try
            Console.WriteLine(LogText)
            Dim LogFileStream As StreamWriter
            SyncLock LogLock
                LogFileStream = File.AppendText(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\DalreVexDesktop\Log-" & DateTime.Now.Year & "-" & DateTime.Now.Month & "-" & DateTime.Now.Day & ".log")
                LogFileStream.WriteLine(DateTime.Now & " - " & LogText)
                ' The file is closed while still holding the lock, so two writers never hold the
                ' same file open.
                LogFileStream.Close()
            End SyncLock
        Catch
            'do nothing because everything is bound to fail, so at least don't crash
        End Try
    End Sub

    ''' <summary>
    ''' The pop-up is cancelled only when there is an active element. Its href opens through the
    ''' shell in the default browser, but only if it parses as an absolute http or https URI. Other
    ''' schemes and relative links are dropped.
    ''' </summary>
    Private Sub WebBrowser1_NewWindow(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles WebBrowser1.NewWindow
        Try
            If Not WebBrowser1 Is Nothing Then
                If Not WebBrowser1.Document Is Nothing Then
                    If Not WebBrowser1.Document.ActiveElement Is Nothing Then
                        ' Clearing TopMost lets the external browser window appear above this
                        ' form.
                        Me.TopMost = False
                        Dim s As String = WebBrowser1.Document.ActiveElement.GetAttribute("href")
                        e.Cancel = True 'don't open a new window within internet explorer
                        Dim target As Uri = Nothing
                        If Not String.IsNullOrEmpty(s) AndAlso Uri.TryCreate(s, UriKind.Absolute, target) AndAlso (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
                            Dim psi As ProcessStartInfo = New ProcessStartInfo(target.AbsoluteUri)
                            psi.UseShellExecute = True
                            Process.Start(psi)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog("Exception while opening new browser window: " & ex.Message & " - Stack Trace: " & ex.StackTrace)
        End Try

    End Sub

    Private Sub WebBrowser1_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating
        Try
            If Not WebBrowser1 Is Nothing Then
                If Not WebBrowser1.Document Is Nothing Then
                    If Not WebBrowser1.Document.ActiveElement Is Nothing Then
                        If InStr(WebBrowser1.Document.ActiveElement.GetAttribute("href"), "app://acknowledge") > 0 Then
                            e.Cancel = True
                            CloseButton.PerformClick()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog("Exception while navigating: " & ex.Message & " - Stack Trace: " & ex.StackTrace)
        End Try

    End Sub

    Private Delegate Sub ShowButtonPanelCallback()
    ''' <summary>
    ''' Reveals the panel by giving it a height of 60. When called off the UI thread, it re-invokes
    ''' itself on the UI thread and waits for that call to finish.
    ''' </summary>
    Private Sub ShowButtonPanel()
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New ShowButtonPanelCallback(AddressOf ShowButtonPanel)
            Me.Invoke(d)
        Else
            ButtonPanel.Height = 60
        End If
    End Sub

    Private Delegate Sub HideButtonPanelCallback()
    ''' <summary>
    ''' Collapses the panel to height 0, using the same cross-thread handling as ShowButtonPanel.
    ''' </summary>
    Private Sub HideButtonPanel()
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New HideButtonPanelCallback(AddressOf HideButtonPanel)
            Me.Invoke(d)
        Else
            ButtonPanel.Height = 0
        End If
    End Sub
    ''' <summary>
    ''' Decodes the body as UTF-8 whatever charset the server declares. Any failure returns "", so
    ''' an empty response and an error look the same to callers.
    ''' </summary>
    Public Function httprequest(thisurl As String) As String
        Try
            Dim client As WebClient = New WebClient()
            Dim obj = client.DownloadData(thisurl)
            Return New UTF8Encoding().GetString(obj)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the first non-null value of propertyname from the query results, or "" if there is
    ''' none. On an exception it returns "Error: " plus the message, so callers must check for that
    ''' prefix.
    ''' </summary>
    Public Function WMIQuery(scope As String, query As String, propertyname As String) As String
        Try
            Dim mgmtScope As ManagementScope

            Dim mgmtOptions As ConnectionOptions = New ConnectionOptions()
            mgmtOptions.EnablePrivileges = True
            mgmtOptions.Impersonation = ImpersonationLevel.Impersonate
            mgmtOptions.Authentication = AuthenticationLevel.PacketPrivacy

            ' The scope is appended directly to "\\.", so it must start with a backslash. For
            ' example, "\root\cimv2" gives "\\.\root\cimv2" on the local machine.
            mgmtScope = New ManagementScope("\\." & scope, mgmtOptions)
            mgmtScope.Connect()
            Dim mgmtQueryObject As ObjectQuery = New ObjectQuery(query)
            Dim mgmtSearcher As ManagementObjectSearcher = New ManagementObjectSearcher(mgmtScope, mgmtQueryObject)
            Dim mgmtCollection As ManagementObjectCollection = mgmtSearcher.Get()

            For Each mgmtObject As ManagementObject In mgmtCollection

                If Not mgmtObject.GetPropertyValue(propertyname) Is Nothing Then

                    Return mgmtObject.GetPropertyValue(propertyname).ToString


                End If
            Next

        Catch ex As Exception
            WriteLog("Exception while performing wmi query: " + ex.Message)
            Return "Error: " & ex.Message

        End Try

        Return ""

    End Function


    ''' <summary>
    ''' Min is inclusive and Max is exclusive, so (1, 4) yields 1, 2 or 3. When Min is greater than
    ''' or equal to Max, Min is returned, so (5, 5) yields 5. The Static generator is created once
    ''' per form instance, so rapid calls do not reuse the same time-based seed.
    ''' </summary>
    Public Function GetRandom(ByVal Min As Integer, ByVal Max As Integer) As Integer
        If Min >= Max Then GetRandom = Min : Exit Function
        Static Generator As System.Random = New System.Random()
        Return Generator.Next(Min, Max)
    End Function


    ''' <summary>
    ''' Read by WndProc on every message. The setter writes the field only when the value actually
    ''' changes.
    ''' </summary>
    Public Overridable Property Moveable() As Boolean
        Get
            Moveable = bMoveable
        End Get
        Set(ByVal value As Boolean)
            If Not bMoveable = value Then
                bMoveable = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enforces Moveable in two ways: it grays the Move item in the system menu, and it drops drag
    ''' and move requests.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_INITMENUPOPUP As Long = &H117
        Const WM_SYSCOMMAND As Integer = &H112
        Const WM_NCLBUTTONDOWN As Integer = &HA1
        Const HTCAPTION = 2
        Const SC_MOVE As Long = &HF010
        If m.Msg = WM_INITMENUPOPUP Then
            ' A non-zero high word of LParam means the menu being opened is the window's system
            ' menu, so only that menu's Move item is touched.
            If m.LParam.ToInt32() \ &H10000 <> 0 Then
                Const MF_ENABLED As Int32 = &H0
                Const MF_GRAYED As Int32 = &H1
                Const MF_DISABLED As Int32 = &H2
                Dim mf_nt As Int32 = MF_ENABLED
                If Not Moveable Then
                    mf_nt = MF_DISABLED Or MF_GRAYED
                End If
                EnableMenuItem(m.WParam, SC_MOVE, 0L Or mf_nt)
            End If
        End If
        ' When the window is not movable, two kinds of messages are swallowed instead of passed
        ' on: a left press on the caption (hit-test 2), and a system Move command. The command is
        ' masked with &HFFF0 because Windows uses the low four bits internally. For example,
        ' &HF012 sent by a drag still matches SC_MOVE. All other messages go to the base handler.
        If Moveable OrElse Not ((m.Msg = WM_NCLBUTTONDOWN AndAlso m.WParam.ToInt32() = HTCAPTION) OrElse (m.Msg = WM_SYSCOMMAND AndAlso (m.WParam.ToInt32() And &HFFF0) = SC_MOVE)) Then
            MyBase.WndProc(m)
        End If
    End Sub
End Class

' Sends SignalR hub calls over whichever client is active, using the ASP.NET connection and
' checking the ASP.NET Core one only when the former is Nothing. Panic sends the device ID when
' enabled and connected, or sets DeferredPanic when enabled but disconnected.
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Threading
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.AspNetCore.SignalR.Client
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32
Imports System.Net.Security

Partial Public Class Form1
	Inherits System.Windows.Forms.Form

	Private Async Sub SendTestNotificationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendTestNotificationToolStripMenuItem.Click
		' Blocks the calling thread for one second before any hub call is made.
		Thread.Sleep(1000)
		Try
			If connection IsNot Nothing Then
				Await _hub.Invoke("TestMessage")
			ElseIf coreconnection IsNot Nothing Then
				Await coreconnection.InvokeAsync("TestMessage")
			Else
				WriteLog("Test failed, there is no active connection. ")
			End If
		Catch ex As Exception
			' Failures are logged rather than rethrown, since an Async Sub has no caller to
			' receive them.
			WriteLog("Exception invoking test notification: " & ex.Message)
		End Try
	End Sub
	''' <summary>
	''' If both connections are Nothing, nothing is sent or flagged.
	''' </summary>
	Public Async Sub Panic()
		If connection IsNot Nothing Then
			If connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Connected Then
				If PanicEnabled Then
					Try
						Await _hub.Invoke("Panic", New String() {GetDeviceID})
						WriteLog("Panic invoked.")
					Catch ex As Exception
						WriteLog("Exception invoking panic: " & ex.Message)
					End Try
				End If
			Else
				' A disconnected connection only records the request, and only while PanicEnabled
				' is set.
				If PanicEnabled Then DeferredPanic = True
			End If
		Else
			If coreconnection IsNot Nothing Then
				If coreconnection.State = Microsoft.AspNetCore.SignalR.Client.HubConnectionState.Connected Then
					If PanicEnabled Then
						Try
							Await coreconnection.InvokeAsync("Panic", GetDeviceID)
							WriteLog("Panic invoked.")
						Catch ex As Exception
							WriteLog("Exception invoking panic: " & ex.Message)
						End Try
					End If
				Else
					If PanicEnabled Then DeferredPanic = True
				End If
			End If
		End If
	End Sub
End Class

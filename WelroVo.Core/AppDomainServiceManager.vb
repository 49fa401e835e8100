' Runs a named service by loading its assembly into a newly named application domain through
' AssemblyReflectionManager. Start and Toggle create a fresh domain name whenever the service is
' not running and keep it in _domainName, which Toggle later uses to unload that domain. The
' service counts as running only when the manager reports assembly info for ServiceName. The
' remaining interface members throw NotImplementedException.
Imports WelroVo.CommonAPI

Public Class AppDomainServiceManager
	Implements IServiceManager

	Public Property ServiceName As String Implements IServiceManager.ServiceName
	Public Property ServicePath As String Implements IServiceManager.ServicePath
	Public Property ServiceExecutable As String Implements IServiceManager.ServiceExecutable
	Public Property Status As ServiceStatus Implements IServiceManager.Status

	Public Event StatusChanged(status As ServiceStatus) Implements IServiceManager.StatusChanged

	Private _appDomainMgr As New AssemblyReflectionManager
	''' <summary>
	''' Holds the domain name from the last load, which Toggle's unload step relies on.
	''' </summary>
	Private _domainName As String = ""

	Public Function IsServiceRunning() As Boolean Implements IServiceManager.IsServiceRunning
		If _appDomainMgr IsNot Nothing Then
			' A null or empty info string counts as stopped.
			Return Not String.IsNullOrEmpty(_appDomainMgr.GetAssemblyInfo(ServiceName))
		Else
			Return False
		End If
	End Function

	Private Function GetNewDomainName() As String
		' Appending the current tick count keeps the names of successive domains distinct; for
		' example, ServiceName "Svc" at 1000 ticks gives "Svc_1000".
		Return Me.ServiceName & "_" & Now.Ticks
	End Function

	''' <summary>
	''' Returns True after a successful load or unload; if either step throws, the exception is
	''' swallowed and the function returns the default False.
	''' </summary>
	Public Function Toggle() As Boolean Implements IServiceManager.Toggle
		If _appDomainMgr Is Nothing Then _appDomainMgr = New AssemblyReflectionManager
		Dim exists = IsServiceRunning()
		If exists = False Then
			_domainName = GetNewDomainName()
			Try
			_appDomainMgr.LoadAssembly(Me.ServiceName, _domainName)
			Return True
			Catch ex As Exception

			End Try
		Else
			Try
			' The assembly is unloaded before its domain, using the domain name saved when it was
			' loaded.
			_appDomainMgr.UnloadAssembly(Me.ServiceName)
			_appDomainMgr.UnloadDomain(_domainName)
			Return True
			Catch ex As Exception

			End Try
		End If
	End Function

	Public Sub Start() Implements IServiceManager.Start
		' Does nothing when the service is already running, and unlike Toggle it passes load
		' failures on to the caller.
		If IsServiceRunning() = False Then
			_domainName = GetNewDomainName()
			Try
			_appDomainMgr.LoadAssembly(Me.ServiceName, _domainName)
			Catch ex As Exception
				Throw
			End Try
			Exit Sub
		End If
	End Sub

	Public Sub [Stop]() Implements IServiceManager.Stop
		Throw New NotImplementedException()
	End Sub

	Public Sub Pause() Implements IServiceManager.Pause
		Throw New NotImplementedException()
	End Sub

	Public Sub [Resume]() Implements IServiceManager.Resume
		Throw New NotImplementedException()
	End Sub

	Public Function IsAvailable() As Boolean Implements IServiceManager.IsAvailable
		Throw New NotImplementedException()
	End Function

	Public Function [Execute](methodName As String, ParamArray params() As Object) As Object Implements IServiceManager.Execute
		Throw New NotImplementedException()
	End Function

	Public Function SendCommand(cmd As CommonAPI.CommonAPIGlobals.SDCInternalCommands) As Boolean Implements IServiceManager.SendCommand
		Throw New NotImplementedException()
	End Function
End Class

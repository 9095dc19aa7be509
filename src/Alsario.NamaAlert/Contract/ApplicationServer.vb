' Hosts the given object as the IApplicationService implementation on a local named-pipe endpoint
' with transport security off, and rethrows any failure to the caller.
Imports System.ServiceModel

Namespace Contract
Public Class ApplicationServer
	Public Shared Sub Open(ByVal instance As Object)
		Try
			Dim uri = New Uri("net.pipe://Alsario/NamaAlert/API")
			Dim binding = New NetNamedPipeBinding(NetNamedPipeSecurityMode.None)

			Dim host As ServiceHost = New ServiceHost(instance, New Uri() {uri})
			host.AddServiceEndpoint(GetType(IApplicationService), binding, String.Empty)
			host.Open()

		Catch ex As Exception
			Throw
		End Try
	End Sub
End Class
End Namespace

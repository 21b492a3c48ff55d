' Creates the WMI disk instances for a store and declares the installers that register the WMI
' schema. WmiInstances links the store's DiskInfo items to the Disks entity class through a
' CommInstances object.
Imports System.Management.Instrumentation

Public Class WmiInstances
	''' <summary>
	''' The list holds the CommInstances object, so it stays referenced as long as this WmiInstances
	''' does.
	''' </summary>
	Private CommInstances As New List(Of Object)
	Public Sub New(ByVal TheStore As CoveUtil.OmniStore.Store)
		CommInstances.Add(New CommInstances(Of ScannerComm.Info.DiskInfo, Info.Disks)(TheStore))
	End Sub
End Class

''' <summary>
''' RunInstaller(True) makes installer tools find and run this class.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class WmiEventInstaller
	Inherits DefaultManagementProjectInstaller

	Private components As System.ComponentModel.IContainer

	Public Sub New()
		MyBase.New()

		'This call is required by the Component Designer.
		InitializeComponent()

	End Sub

	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' The base Dispose runs in Finally, so it still runs if disposing the container throws.
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
	End Sub

End Class

<System.ComponentModel.RunInstaller(True)> Public Class WmiInstaller
	Inherits DefaultManagementInstaller

	Private components As System.ComponentModel.IContainer

	Public Sub New()
		MyBase.New()

		'This call is required by the Component Designer.
		InitializeComponent()

	End Sub

	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
	End Sub

End Class

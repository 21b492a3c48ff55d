Imports System.Management.Instrumentation

' The Disks class is published by this process (decoupled provider); DiskChangedEvent is an event
' class of the instrumented namespace. Both live in the same WMI namespace.
<Assembly: WmiConfiguration("root\Scanner", HostingModel:=ManagementHostingModel.Decoupled)>
<Assembly: Instrumented("root\Scanner")>

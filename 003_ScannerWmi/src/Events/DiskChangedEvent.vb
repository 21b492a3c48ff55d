' WMI event reporting that a disk, identified by its device index, has changed. Publish queues the
' index under PublishLock and asks a shared DelayedAction to run a flush soon. The flush drains
' the whole queue, firing one event per index through a shared ReportingAction. Several Publish
' calls made close together can therefore be delivered by one flush.
Imports CoveUtil

Namespace Events
    <System.Management.Instrumentation.InstrumentationClass(System.Management.Instrumentation.InstrumentationType.Event)>
    Public Class DiskChangedEvent

        Private DeviceIndexValue As Integer

        Private Shared FireDelay As New CoveUtil.Actions.DelayedAction(2000, 10000)

        Private Shared FireAction As New CoveUtil.ReportingAction(False, False, Nothing)

        Public ReadOnly Property DeviceIndex As Integer
            Get
                Return DeviceIndexValue
            End Get
        End Property

        Private Shared ToPublish As New Queue(Of Integer)

        Private Shared PublishLock As New Object

        Public Sub New(ByVal TheDeviceIndex As Integer)
            DeviceIndexValue = TheDeviceIndex
        End Sub


        Public Shared Sub Publish(ByVal TheDeviceIndex As Integer)
            SyncLock PublishLock
                ToPublish.Enqueue(TheDeviceIndex)
            End SyncLock
            FireDelay.CallSoon(
            Sub()
                SyncLock PublishLock
                    ' Indexes that are equal are not merged, so each queued index fires its own
                    ' event. Enqueue waits on the same lock while a drain is running.
                    Do While ToPublish.Any
                        FireAction.Run(Sub() System.Management.Instrumentation.Instrumentation.Fire(
                                  New DiskChangedEvent(ToPublish.Dequeue)
                              ),
                          Nothing
                        )
                    Loop
                End SyncLock

            End Sub
            )

        End Sub

    End Class
End Namespace

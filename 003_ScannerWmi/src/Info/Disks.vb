' Exposes one disk as a WMI entity named "Disks", keyed by DeviceIndex, with read-only probe
' properties built from the disk item and the settings and SMART records linked to it in the
' shared store. Most probes run inside a store lock and reach the linked records through a
' TreeItem wrapper. When a record is missing, the probes return a fixed default such as 0, False,
' "", -1 or Nothing instead of throwing. GetAssociatedTypes names the record types tied to a disk,
' and Changed announces a change for this disk's index.
Imports System.Management.Instrumentation

Namespace Info

<ManagementEntity(Name:="Disks")>
Public Class Disks
	Inherits CommInfo
	Public ReadOnly Property Item As ScannerComm.Info.DiskInfo
		Get
			Return CommItem
		End Get
	End Property

	''' <summary>
	''' Each read builds a new wrapper over the store and the current item, so a probe that uses
	''' TreeItem several times builds several wrappers.
	''' </summary>
	Public ReadOnly Property TreeItem As ScannerComm.StoreAccessors.TreeItems.DiskInfo
		Get
			Return New ScannerComm.StoreAccessors.TreeItems.DiskInfo(Store, Item)
		End Get
	End Property


	''' <summary>
	''' The WMI key that tells one disk instance from another.
	''' </summary>
	<ManagementKey()>
	Public ReadOnly Property DeviceIndex As Integer
		Get
			Return Item.DeviceIndex
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property Name As String
		Get
			Return Item.GetName(Store)
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property Size As UInt64
		Get
			Return Item.Size
		End Get
	End Property

	''' <summary>
	''' Whole degrees Celsius, with 0 when there is no SMART record. A Nothing result becomes 0.0
	''' through GetValueOrDefault. CInt rounds to the nearest integer and sends halves to the even
	''' one, so 41.6 gives 42 and 36.5 gives 36.
	''' </summary>
	<ManagementProbe()>
	Public ReadOnly Property TemperatureC As Integer
		Get
			Return CInt(Store.UsingLock(Of Double?)(
				Function()
					Dim DiskSettings = TreeItem.DiskSettings.Item?.Value
					Dim DiskInfo = TreeItem.SmartDiskInfo.Item
					Dim Meanings = DiskInfo?.SmartMeaning.Item?.Value

					If DiskInfo IsNot Nothing Then
						Return DiskInfo.Value.TemperatureC(Meanings, DiskSettings)
					End If
					Return Nothing
				End Function
			).GetValueOrDefault)
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property TemperaturePreferenceIsF As Boolean
		Get
			' The lock context is disposed even on the early Return. When no Scanner settings
			' object exists, the answer is Celsius (False).
			Using Store.UsingLockContext(Nothing, Nothing)
				Dim ScannerSettings = Store.GetFirstObject(Of ScannerComm.Info.Settings.Scanner)(False)
				If ScannerSettings Is Nothing Then Return False
				Return ScannerSettings.IsTemperatureInFahrenheit
			End Using
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property PowerState As String
		Get
			Return Item.PowerMode.ToString
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property IsHot As Boolean
		Get
			Try
				' Any exception thrown while evaluating, including one raised by IsHot, makes the
				' probe report False.
				Return Store.UsingLock(
					Function()
						Dim DiskInfo = TreeItem.SmartDiskInfo.Item
						' The SMART record only has to exist here. The heat check itself runs on
						' the tree item's value with a 0.0 argument.
						If DiskInfo Is Nothing Then Return False

						Return TreeItem.Value.IsHot(Store, 0.0).Result
					End Function
				)
			Catch ex As Exception
				Return False
			End Try
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property IsSmartWarning As Boolean
		Get
			Return Store.UsingLock(
				Function()
					Dim DiskSettings = TreeItem.DiskSettings.Item?.Value
					Dim DiskInfo = TreeItem.SmartDiskInfo.Item
					Dim Meanings = DiskInfo?.SmartMeaning.Item?.Value

					If DiskInfo IsNot Nothing Then
						Return DiskInfo.Value.HasWarning(Meanings, DiskSettings)
					End If
					Return False
				End Function
			)
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property IsSmartPastThresholds As Boolean
		Get
			Return Store.UsingLock(
				Function()
					Dim DiskSettings = TreeItem.DiskSettings.Item?.Value
					Dim DiskInfo = TreeItem.SmartDiskInfo.Item
					Dim Meanings = DiskInfo?.SmartMeaning.Item?.Value

					If DiskInfo IsNot Nothing Then
						Return DiskInfo.Value.IsPastThreshold(Meanings, DiskSettings)
					End If
					Return False
				End Function
			)
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property IsSmartPastAdvisoryThresholds As Boolean
		Get
			Return Store.UsingLock(
				Function()
					Dim DiskSettings = TreeItem.DiskSettings.Item?.Value
					Dim DiskInfo = TreeItem.SmartDiskInfo.Item
					Dim Meanings = DiskInfo?.SmartMeaning.Item?.Value

					If DiskInfo IsNot Nothing Then
						Return DiskInfo.Value.IsPastThresholdAdvisory(Meanings, DiskSettings)
					End If
					Return False
				End Function
			)
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property IsSmartFailurePredicted As Boolean
		Get
			Return Store.UsingLock(
				Function()
					Dim DiskInfo = TreeItem.SmartDiskInfo.Item
					Dim DiskSettings = TreeItem.DiskSettings.Item?.Value
					Dim Meanings = DiskInfo?.SmartMeaning.Item?.Value

					If DiskInfo IsNot Nothing Then
						' True when the drive's own failure-prediction flag is set, or when a
						' pre-failure attribute is past its threshold, even if the other one is
						' clear.
						Return DiskInfo.Value.PredictFailure OrElse DiskInfo.Value.IsPastThresholdPreFailure(Meanings, DiskSettings)
					End If
					Return False
				End Function
			)

		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property IsDamaged As Boolean
		Get
			Return Store.UsingLock(
				Function()
					' The result comes only from the disk-check record's health flag. It is False
					' when no check record exists.
					Dim DiskCheckInfo = TreeItem.DiskCheckInfo.Item
					If DiskCheckInfo IsNot Nothing Then
						Return DiskCheckInfo.Value.IsUnhealthy
					End If
					Return False
				End Function
			)
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property SerialNumber As String
		Get
			' Identify data takes priority. If identify data exists but lacks this field, the
			' result is "" and not the item's own SerialNumber. The same rule holds for Model and
			' Firmware.
			If (Item.DiskIdentify IsNot Nothing) Then
				If (Item.DiskIdentify.Value.SerialNumber IsNot Nothing) Then
					Return Item.DiskIdentify.Value.SerialNumber.Trim()
				End If
				Return ""
			End If
			Return Item.SerialNumber
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property Model As String
		Get
			If (Item.DiskIdentify IsNot Nothing) Then
				If (Item.DiskIdentify.Value.Model IsNot Nothing) Then
					Return Item.DiskIdentify.Value.Model.Trim()
				End If
				Return ""
			End If
			Return Item.Model
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property Firmware As String
		Get
			If (Item.DiskIdentify IsNot Nothing) Then
				If (Item.DiskIdentify.Value.Firmware IsNot Nothing) Then
					Return Item.DiskIdentify.Value.Firmware.Trim()
				End If
				Return ""
			End If
			Return Item.FirmwareRevision
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property LocationCase As String
		Get
			Return Store.UsingLock(
				Function()
					' Nothing when the disk has no settings record. LocationBay follows the same
					' rule.
					Return TreeItem.DiskSettings.Item?.Value?.LocationCase
				End Function
			)
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property LocationBay As String
		Get
			Return Store.UsingLock(
				Function()
					Return TreeItem.DiskSettings.Item?.Value?.LocationBay
				End Function
			)
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property PassthroughMethod As Integer
		Get
			Using Store.UsingLockContext(Nothing, Nothing)
				' The Return inside Using still disposes the lock context. When no passthrough
				' method is recorded, the value is -1.
				If Item.PassthroughMethod IsNot Nothing Then Return CInt(Item.PassthroughMethod.Value)
			End Using
			Return -1
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property InterfaceType As String
		Get
			Using Store.UsingLockContext(Nothing, Nothing)
				Return Item.InterfaceType.ToString
			End Using
		End Get
	End Property

	<ManagementProbe()>
	Public ReadOnly Property BytesPerSector As UInt32
		Get
			Using Store.UsingLockContext(Nothing, Nothing)
				Return Item.BytesPerSector
			End Using
		End Get
	End Property

	''' <summary>
	''' Subscribers get only the device index and must reread the probes for new values.
	''' </summary>
	Public Overrides Sub Changed()
		Events.DiskChangedEvent.Publish(DeviceIndex)
	End Sub

	Public Overrides Function GetAssociatedTypes() As Type()
		' These are the record types whose changes concern a disk: the disk-check, SMART, SMART
		' meaning, per-disk settings and scanner settings types.
		Return {
			GetType(ScannerComm.Info.Settings.DiskCheckInfo),
			GetType(ScannerComm.Info.SmartDiskInfo),
			GetType(ScannerComm.Info.SmartMeanings),
			GetType(ScannerComm.Info.Settings.Disk),
			GetType(ScannerComm.Info.Settings.Scanner)
		}
	End Function
End Class
End Namespace

Imports CoveUtil.OmniStore
Imports ScannerComm.Info
Imports ScannerComm.Info.Settings
Imports ScannerWmi.Info

Public Class DisksTests

    ''' <summary>
    ''' Builds one SMART entry with the threshold on the pair and the ID, flags, normalized value
    ''' and raw value on the native attribute, so each test line below can state a whole attribute
    ''' in one call.
    ''' </summary>
    Private Shared Function Attr(Id As Byte, Flags As UShort, Value As Byte, Raw As Long, Threshold As Byte) As SmartAttributeThresholdPair
        Return New SmartAttributeThresholdPair With {.Threshold = Threshold,
            .Attribute = New SmartAttribute With {.Native = New NativeSmartAttribute With {.ID = Id, .Flags = Flags, .Value = Value, .RawValue = Raw}}}
    End Function

    <Fact>
    Public Sub ProbesReadTheDiskItsSmartDataAndSettingsFromTheStore()
        Dim Store As New Store
        ' The identify data and the item carry different serial and firmware values, so the
        ' assertions show which source the provider reads.
        Dim Disk As New DiskInfo With {.DeviceIndex = 3, .Size = 500UL, .PowerMode = DiskInfo.PowerModes.Idle,
            .DiskIdentify = New DiskInfo.DiskIdentifyData With {.SerialNumber = "  S123 ", .Firmware = "FW1 "},
            .SerialNumber = "other", .Model = "Model X", .FirmwareRevision = "other",
            .PassthroughMethod = DiskInfo.PassthroughMethods.Sat, .InterfaceType = DiskInfo.InterfaceTypes.Sata, .BytesPerSector = 512UI}
        Dim Smart As New SmartDiskInfo
        Smart.Attributes.Add(Attr(194, 0, 100, &H1_0000_2A, 0))   ' 42 °C in the low byte
        Smart.Attributes.Add(Attr(5, 1, 100, 8, 10))               ' 8 reallocated sectors
        ' Normalized value 6 against threshold 6 is the case the test expects to count as past the
        ' thresholds and as a predicted failure.
        Smart.Attributes.Add(Attr(1, 1, 6, 0, 6))                  ' pre-failure, at its threshold
        ' With HotTemperatureC at 40, the 42 read from attribute 194 is expected to make IsHot
        ' true.
        Store.Add(New Settings.Scanner With {.IsTemperatureInFahrenheit = True, .HotTemperatureC = 40})
        Store.Add(Disk)
        Store.Add(Smart, Disk)
        ' Attribute 5 has raw value 8 and WarnAboveRaw is 0, so 8 > 0 is expected to raise
        ' IsSmartWarning.
        Store.Add(New SmartMeanings With {.Attributes = {New SmartMeaning With {.AttributeId = 5, .WarnAboveRaw = 0}}.ToList}, Smart)
        Store.Add(New Disk With {.LocationCase = "Case 1", .LocationBay = "Bay 2"}, Disk)
        Store.Add(New DiskCheckInfo With {.IsUnhealthy = True}, Disk)

        ' The wrapper gets only the item and the store, so every property below must come from
        ' what the store holds for that item.
        Dim Wmi As New Disks With {.CommItem = Disk, .Store = Store}

        Assert.Equal(3, Wmi.DeviceIndex)
        ' Name takes the item's own Model, while Model below comes only from identify data, which
        ' has none.
        Assert.Equal("Model X (Case 1)", Wmi.Name)
        Assert.Equal(42, Wmi.TemperatureC)
        Assert.True(Wmi.TemperaturePreferenceIsF)
        Assert.Equal("Idle", Wmi.PowerState)
        Assert.True(Wmi.IsHot)
        Assert.True(Wmi.IsSmartWarning)
        Assert.True(Wmi.IsSmartPastThresholds)
        Assert.False(Wmi.IsSmartPastAdvisoryThresholds)
        Assert.True(Wmi.IsSmartFailurePredicted)
        Assert.True(Wmi.IsDamaged)
        ' Identify data wins over the item's own values, trimmed, and is empty where it has none.
        Assert.Equal("S123", Wmi.SerialNumber)
        Assert.Equal("", Wmi.Model)
        Assert.Equal("FW1", Wmi.Firmware)
        Assert.Equal("Case 1", Wmi.LocationCase)
        Assert.Equal("Bay 2", Wmi.LocationBay)
        Assert.Equal(CInt(DiskInfo.PassthroughMethods.Sat), Wmi.PassthroughMethod)
        Assert.Equal("Sata", Wmi.InterfaceType)
        Assert.Equal(512UI, Wmi.BytesPerSector)
        Assert.Equal(500UL, Wmi.Size)
    End Sub

    <Fact>
    Public Sub ADiskWithoutSmartDataOrSettingsReportsDefaults()
        Dim Store As New Store
        Dim Disk As New DiskInfo With {.SerialNumber = "S9", .Model = "M9", .FirmwareRevision = "F9"}
        Store.Add(Disk)
        Dim Wmi As New Disks With {.CommItem = Disk, .Store = Store}

        Assert.Equal(0, Wmi.TemperatureC)
        Assert.False(Wmi.TemperaturePreferenceIsF)
        ' Or, unlike OrElse, evaluates every property, so each one is read even after one is true.
        Assert.False(Wmi.IsHot Or Wmi.IsSmartWarning Or Wmi.IsSmartPastThresholds Or Wmi.IsSmartFailurePredicted Or Wmi.IsDamaged)
        Assert.Equal({"S9", "M9", "F9"}, {Wmi.SerialNumber, Wmi.Model, Wmi.Firmware})
        Assert.Null(Wmi.LocationCase)
        ' With no passthrough method set on the item, the test expects -1 rather than a member of
        ' the enum.
        Assert.Equal(-1, Wmi.PassthroughMethod)
    End Sub

End Class

Imports CoveUtil.OmniStore
Imports ScannerComm.Info

' Does the disk service's part: fills its store, publishes the disks to WMI, then changes one.
' Publishing needs Windows' WMI and the assembly installed with InstallUtil (ScannerWmi.dll).
Module Program
    Sub Main()
        Dim Store As New Store
        Store.Add(New Settings.Scanner)
        For Index = 0 To 1
            Dim Disk As New DiskInfo With {.DeviceIndex = Index, .Model = "Disk model " & Index, .Size = 500UL << 30, .BytesPerSector = 512UI}
            Store.Add(Disk)
            Dim Smart As New SmartDiskInfo
            Smart.Attributes.Add(New SmartAttributeThresholdPair With {.Attribute = New SmartAttribute With {.Native = New NativeSmartAttribute With {.ID = 194, .Value = 100, .RawValue = 35 + Index}}})
            Store.Add(Smart, Disk)
            Store.Add(New Settings.Disk, Disk)
        Next

        Dim Instances As New ScannerWmi.WmiInstances(Store)
        Console.WriteLine("Published class Disks in root\Scanner. Query it with: Get-CimInstance -Namespace root\Scanner -ClassName Disks")

        ' A settings change of disk 0 fires DiskChangedEvent for DeviceIndex 0 about two seconds later.
        Dim FirstDisk = Store.GetFirstObject(Of DiskInfo)(False)
        Dim DiskSettings = Store.GetFirstChild(Of Settings.Disk)(FirstDisk)
        DiskSettings.LocationCase = "Case 1"
        Store.Update(DiskSettings)

        Console.WriteLine("Press Enter to stop.")
        Console.ReadLine()
        GC.KeepAlive(Instances)
    End Sub
End Module

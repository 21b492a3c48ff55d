Imports CoveUtil.OmniStore
Imports ScannerComm.Info

' Does the disk service's part: creates the WMI provider on its store, as the service does before
' it loads its disks, then adds the disks, which the provider publishes, and changes one.
' Publishing needs Windows' WMI and the assembly installed with InstallUtil (ScannerWmi.dll).
Module Program
    Sub Main()
        Dim Store As New Store
        Dim Instances As New ScannerWmi.WmiInstances(Store)
        Store.Add(New Settings.Scanner)
        For Index = 0 To 1
            Dim Disk As New DiskInfo With {.DeviceIndex = Index, .Model = "Disk model " & Index, .Size = 500UL << 30, .BytesPerSector = 512UI}
            Store.Add(Disk)
            Dim Smart As New SmartDiskInfo
            Smart.Attributes.Add(New SmartAttributeThresholdPair With {.Attribute = New SmartAttribute With {.Native = New NativeSmartAttribute With {.ID = 194, .Value = 100, .RawValue = 35 + Index}}})
            Store.Add(Smart, Disk)
            Store.Add(New Settings.Disk, Disk)
        Next
        Console.WriteLine("Added disks 0 and 1; each was published as an instance of class Disks in root\Scanner. Query them with: Get-CimInstance -Namespace root\Scanner -ClassName Disks")

        ' The provider fires DiskChangedEvent for DeviceIndex 0 about two seconds after this change.
        Dim FirstDisk = Store.GetFirstObject(Of DiskInfo)(False)
        Dim DiskSettings = Store.GetFirstChild(Of Settings.Disk)(FirstDisk)
        DiskSettings.LocationCase = "Case 1"
        Store.Update(DiskSettings)
        Console.WriteLine("Changed the settings of disk 0.")

        Console.WriteLine("Press Enter to stop.")
        Console.ReadLine()
        GC.KeepAlive(Instances)
    End Sub
End Module

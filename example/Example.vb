' Example: a caller of the library, on a stand-in camera (stubs/CaptureDevice).
Module Example
    ' The caller's part: the root that the resolution dialog hands the chosen format to.
    Public Class Root
        Public _SaveBMI As Object
    End Class

    Sub Main()
        Dim camera = StandIn.CaptureDevice.Create("Webcam di prova", {{640, 480, 24}, {320, 240, 24}, {1280, 720, 24}}, 0, New Guid("8f8b6f91-5c7a-4a3e-9d2b-1e4f6a7b8c9d"))
        Dim device As New DShow_FilterWrapperObject(0, camera, FilterCategory.VideoInputDevice, New Root)
        Dim info As New PinInfo
        Console.WriteLine("Descrizione: " & device.getDescription)
        Console.WriteLine("Categoria: " & device.TypeOf_RefMoniker.ToString)
        device.GetCapturePIN.QueryPinInfo(info)
        DsUtils.FreePinInfo(info)
        Console.WriteLine("Pin di cattura: " & info.name)
        Console.WriteLine("Risoluzione corrente: " & device.GetCurrentVideoRes)
        device.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_SetResolutionDialog, Guid.Empty)
        Console.WriteLine("Risoluzione dopo la finestra: " & device.GetCurrentVideoRes)
        Console.WriteLine("Pagine delle proprietà: " & device.ConfigureDevice(DShow_FilterWrapperObject.CDialog_Type_DriverSpecificDialog, device.TypeOf_RefMoniker))
        device.Dispose()
    End Sub
End Module

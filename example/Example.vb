' The library's short example: start the device, or its stand-in, on COM<n> first, then
' dotnet run --project example -- n
Module Example

    Sub Main(ByVal args As String())
        log4net.Config.BasicConfigurator.Configure()

        Console.WriteLine("open: {0}", UniMosOpen(CInt(args(0))))

        UniMosState_pump()
        Console.WriteLine("pump: {0}", UniMos_GetPump())

        UniMosMove_A()
        Console.WriteLine("measure: {0}", UniMos_GetMess())
        Console.WriteLine("switch: {0}", UniMos_GetSwitch())

        UniMosMoveUp_S()
        Console.WriteLine("close: {0}", UniMosClose())
    End Sub

End Module

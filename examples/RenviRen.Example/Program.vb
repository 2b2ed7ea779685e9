'Example: drives one 120KV USB board through the library and prints each step
'Run: dotnet run --project examples/RenviRen.Example -- [serial] [HV setpoint in 10s of volts] [current setpoint in 10s of uA]
Module Program
    Function Main(ByVal vArgs() As String) As Integer
        Dim vSerials As List(Of String)
        Dim vSerial As String
        Try
            vl20KV_Error = Nothing
            vSerials = l20KV_GetDeviceList()
            Report("Boards", String.Join(" ", vSerials))
            'The serial defaults to the first board listed
            vSerial = If(vArgs.Length > 0, vArgs(0), vSerials.FirstOrDefault())
            Report("Connect " & vSerial, l20KV_Connect(vSerial))
            Report("Device present", l20KV_TestDevicePresent())
            Report("Tube present", l20KV_TestTubePresent())
            l20KV_I2CSendUInt16(cRegSetHV, If(vArgs.Length > 1, vArgs(1), 0))
            l20KV_I2CSendUInt16(cRegSetUA, If(vArgs.Length > 2, vArgs(2), 0))
            Report("SetHV", l20KV_I2CReadInt16(cRegSetHV))
            Report("SetUA", l20KV_I2CReadInt16(cRegSetUA))
            Report("Watchdog on", l20KV_WatchDogEnabled(True))
            Report("X-rays on", l20KV_XRaysEnabled(True))
            Report("HV enable", l20KV_I2CReadByte(cRegHVEnable))
            Report("X-rays off", l20KV_XRaysEnabled(False))
            Report("Disconnect", l20KV_Disconnect())
        Catch ex As Exception
            'A failed read throws; the library's message is in vl20KV_Error
            Console.WriteLine("Error: " & If(vl20KV_Error, ex.Message))
            Return 1
        End Try
        Return 0
    End Function
    '-----------------------------------------------------------------------------------------------------
    'Prints one step's result, or throws once the library has reported a failure
    Private Sub Report(ByVal vStep As String, ByVal vResult As Object)
        If vl20KV_Error IsNot Nothing Then Throw New Exception(vl20KV_Error)
        Console.WriteLine(vStep & ": " & vResult)
    End Sub
End Module

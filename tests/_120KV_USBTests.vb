'The module shares one FTDI handle, so no two tests may run at once
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'-----------------------------------------------------------------------------------------------------
'Jobs on a board that is open and whose tube is powered
Public Class ConnectedBoardTests
    Implements IDisposable

    ''' <summary>
    ''' Each test opens KV120001 afresh. The stub's Devices list is Shared, so register values
    ''' written by one test remain for later ones; only BytesBeforeDrop is reset when a board is
    ''' opened.
    ''' </summary>
    Public Sub New()
        vl20KV_Error = Nothing
        Assert.True(l20KV_Connect("KV120001"), vl20KV_Error)
        Assert.True(l20KV_TestDevicePresent(), vl20KV_Error)
    End Sub
    ''' <summary>
    ''' Closing clears the stub's reply queue, so no unread bytes leak into the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        l20KV_Disconnect()
    End Sub

    <Fact>
    Public Sub DevicePresentLeavesRelayOnAsRawFrameReads()
        ' 1B 03 00 01 20 asks the display board for register 0x20, the power relay that the stub
        ' checks before the tube answers.
        Assert.True(l20KV_SendData(New Byte() {&H1B, &H3, 0, 1, &H20}))
        Assert.Equal(New Byte() {&H1B, &H3, 0, 2, &H20, 1}, l20KV_ReceiveData())
    End Sub

    <Fact>
    Public Sub TubeAnswersOnceRelayIsOn()
        ' The stub answers I2C frames only for address 0x67 and only while register 0x20 is
        ' nonzero.
        Assert.True(l20KV_TestTubePresent(), vl20KV_Error)
    End Sub

    <Fact>
    Public Sub WritesGoLittleEndianFromTheRegister()
        ' The 1 is the ack byte the stub's I2C-write reply carries when the tube answered.
        Assert.Equal(1, CInt(l20KV_I2CSendByte(&H60, &HAB)))
        Assert.Equal(1, CInt(l20KV_I2CSendBytes(&H61, New Byte() {1, 2})))
        l20KV_I2CSendUInt16(&H63, &H1234)
        l20KV_I2CSendUInt24(&H65, &H563412)
        l20KV_I2CSendUInt32(&H68, &H12345678)
        ' The reply keeps its 4-byte header (count 12). Each value is low byte first: 0x1234 lands
        ' at 0x63 as 34 12, 0x563412 at 0x65 as 12 34 56, and 0x12345678 at 0x68 as 78 56 34 12.
        Assert.Equal(New Byte() {&H1B, &H1, 0, 12, &HAB, 1, 2, &H34, &H12, &H12, &H34, &H56, &H78, &H56, &H34, &H12},
                     l20KV_I2CReadData(&H60, 12))
        'Only the pointer moves, so a raw read goes on from there
        Assert.Equal(1, CInt(l20KV_I2CSetRegister(&H63)))
        ' Raw I2C read of 2 bytes from address 0x67, starting at the pointer left at 0x63.
        l20KV_SendData(New Byte() {&H1B, &H1, 0, 2, &H67})
        Assert.Equal(New Byte() {&H1B, &H1, 0, 2, &H34, &H12}, l20KV_ReceiveData())
    End Sub

    <Fact>
    Public Sub ReadsAssembleLittleEndianValues()
        l20KV_I2CSendBytes(&H70, New Byte() {&H78, &H56, &H34, &H12})
        Assert.Equal(CByte(&H78), l20KV_I2CReadByte(&H70))
        Assert.Equal(CUShort(&H5678), l20KV_I2CReadInt16(&H70))
        ' A 24-bit read takes the three bytes 78 56 34 at 0x70 to 0x72, which gives 0x345678.
        Assert.Equal(CUInt(&H345678), l20KV_I2CReadInt24(&H70))
        Assert.Equal(CUInt(&H12345678), l20KV_I2CReadInt32(&H70))
        'The line drops after the pointer reply and one byte of the read reply
        FTD2XX_NET.FTDI.Devices(0).BytesBeforeDrop = 5 + 5
        ' The budget of 10 covers the pointer write's reply (4 header bytes plus the ack) and the
        ' read reply's header plus 1 of its 2 data bytes. The short read gives Nothing.
        Assert.Null(l20KV_I2CReadData(&H70, 2))
        Assert.Equal("I2CReadData - tube communication ReceiveData error I2C-r", vl20KV_Error)
    End Sub

    <Fact>
    Public Sub EnableRegisterIsSetAndReadBack()
        Assert.Equal(5, CInt(I20KV_SetEnable(5)))
        Assert.Equal(5, CInt(l20KV_ReadEnable()))
        ' 300 does not fit a byte; the call is refused, and the next read still shows 5.
        Assert.False(I20KV_SetEnable(300))
        Assert.Equal(5, CInt(l20KV_ReadEnable()))
        'The line drops before the value byte
        FTD2XX_NET.FTDI.Devices(0).BytesBeforeDrop = 5
        ' With 5 bytes allowed, the display-board read reply brings its header and the register
        ' number but not the value.
        Assert.Null(l20KV_ReadEnable())
        Assert.Equal("TestDevicePresent - communication error", vl20KV_Error)
    End Sub

    <Fact>
    Public Sub WatchDogPingAndBitKeepTheOtherBits()
        l20KV_I2CSendByte(cRegWatchDog, &H7)
        Assert.Equal(1, CInt(l20KV_WatchDogPing()))
        ' A ping leaves the watchdog register at 0, whatever it held before.
        Assert.Equal(CByte(0), l20KV_I2CReadByte(cRegWatchDog))
        l20KV_I2CSendByte(cRegHVEnable, &H1)
        Assert.Equal(1, CInt(l20KV_WatchDogEnabled(True)))
        ' The watchdog flag is bit 1 of the HV enable register. Setting it keeps bit 0, so 0x01
        ' becomes 0x03, and clearing it gives 0x01 again.
        Assert.Equal(CByte(&H3), l20KV_I2CReadByte(cRegHVEnable))
        l20KV_WatchDogEnabled(False)
        Assert.Equal(CByte(&H1), l20KV_I2CReadByte(cRegHVEnable))
    End Sub

    <Fact>
    Public Sub XRaysSwitchKeepingOnlyTheWatchDogBit()
        l20KV_I2CSendByte(cRegHVEnable, &H6)
        Assert.Equal(1, CInt(l20KV_XRaysEnabled(True)))
        ' X-rays on keeps bit 1, drops bit 2 and sets bit 0, so 0x06 becomes 0x03.
        Assert.Equal(CByte(&H3), l20KV_I2CReadByte(cRegHVEnable))
        l20KV_XRaysEnabled(False)
        Assert.Equal(CByte(&H2), l20KV_I2CReadByte(cRegHVEnable))
        l20KV_I2CSendByte(cRegHVEnable, &H4)
        l20KV_XRaysEnabled(True)
        Assert.Equal(CByte(&H1), l20KV_I2CReadByte(cRegHVEnable))
    End Sub

    <Fact>
    Public Sub AdminEnablesAndModeGoToTheirRegisters()
        Assert.Equal(1, CInt(l20KV_kVFaultEN(1)))
        Assert.Equal(1, CInt(l20KV_kVSetAdjustEN(2)))
        Assert.Equal(1, CInt(l20KV_kVMonAdjustEN(3)))
        ' Skip(4) drops the reply header. 0xA8 to 0xAA hold the set-adjust, monitor-adjust and
        ' fault enables.
        Assert.Equal(New Byte() {2, 3, 1}, l20KV_I2CReadData(&HA8, 3).Skip(4))
        Assert.Equal(1, CInt(l20KV_AdminMode(True)))
        ' Admin mode on stores 0x5A at 0xFA; off stores 0.
        Assert.Equal(CByte(&H5A), l20KV_I2CReadByte(&HFA))
        l20KV_AdminMode(False)
        Assert.Equal(CByte(0), l20KV_I2CReadByte(&HFA))
    End Sub

    <Fact>
    Public Sub EEPageIsSetAndReadBack()
        ' 0x102 needs more than one byte.
        Assert.Equal(&H102, l20KV_SetEEPage(&H102))
    End Sub
End Class

'-----------------------------------------------------------------------------------------------------
'Listing, opening and the failures before a board or tube answers
Public Class BoardAccessTests

    <Fact>
    Public Sub OnlyThe120KVBoardsAreListed()
        ' The third stub device, described "FT232R USB UART", is left out of the list.
        Assert.Equal(New String() {"KV120001", "KV120002"}, l20KV_GetDeviceList())
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnectByListedSerial()
        Assert.True(l20KV_Connect(l20KV_GetDeviceList()(1)))
        Assert.True(l20KV_Disconnect())
    End Sub

    <Fact>
    Public Sub UnknownOrEmptySerialDoesNotConnect()
        Assert.False(l20KV_Connect("NOPE"))
        Assert.Equal("Connect - open device NOPE error", vl20KV_Error)
        Assert.False(l20KV_Connect(""))
        ' The serial is embedded in the message, so an empty one leaves two spaces.
        Assert.Equal("Connect - open device  error", vl20KV_Error)
    End Sub

    <Fact>
    Public Sub NothingOpenFailsWithMessage()
        vl20KV_Error = Nothing
        Assert.False(l20KV_Disconnect())
        Assert.Equal("Disconnect - close error", vl20KV_Error)
        ' The stub's Write returns FT_DEVICE_NOT_OPENED, and the send yields Nothing.
        Assert.Null(l20KV_I2CSendByte(cRegSetHV, 1))
        Assert.Equal("I2CSendByte - tube communication SendData error I2C-w", vl20KV_Error)
    End Sub

    <Fact>
    Public Sub ReceiveWithNothingToReadTimesOutWithHeaderOnly()
        Dim vWatch As Stopwatch = Stopwatch.StartNew()
        Assert.True(l20KV_Connect("KV120002"))
        ' With an empty queue, the call waits at least 500 ms and returns only a 4-byte array.
        Assert.Equal(4, l20KV_ReceiveData().Length)
        Assert.True(vWatch.ElapsedMilliseconds >= 500)
        l20KV_Disconnect()
    End Sub

    <Fact>
    Public Sub TubeIsAbsentWhileRelayIsOff()
        Assert.True(l20KV_Connect("KV120002"))
        'Relay off through a raw display-board write
        l20KV_SendData(New Byte() {&H1B, &H2, 0, 2, &H20, 0})
        ' Reads the echoed 1B 02 00 02 20 00 so that it does not sit ahead of the tube reply.
        l20KV_ReceiveData()
        Assert.False(l20KV_TestTubePresent())
        ' With the relay off, the stub's I2C-write reply carries a 0 ack.
        Assert.Equal("TestTubePresent - tube communication ReceiveData error I2C-w", vl20KV_Error)
        l20KV_Disconnect()
    End Sub
End Class

Public Module _120KV_USB
    ''' <summary>
    ''' Every function shares this one handle and vFTStatus. Only one board can be open at a time,
    ''' and calls must not overlap, or one caller's reply could be read by another.
    ''' </summary>
    Private ReadOnly vFTDI As New FTD2XX_NET.FTDI
    Private vFTStatus As FTD2XX_NET.FTDI.FT_STATUS
    ''' <summary>
    ''' This holds only the last failure message. Successful calls leave it as it was.
    ''' </summary>
    Public vl20KV_Error As String
    '-----------------------------------------------------------------------------------------------------
    'Set vl20KV_Error to Nothing before calling this function to get its status before more calls in the future
    'Usage of[USB Port Functions] regarding the [120KV USB Board] connected to the [120KV500uA Display Board]
    'Fixed parameters within the program so changing them only having to be done once here
    Private Const cCommTimeOutTries As Integer = 3
    ''' <summary>
    ''' This bounds each ReceiveData call. It is also the wait after switching the power relay on in
    ''' TestDevicePresent.
    ''' </summary>
    Private Const cCommTimeOut As Integer = 500 'mS
    'Command Tokens
    Private Const cCMDSTART As Integer = &H1B
    ''' <summary>
    ''' This is the second byte of each frame. I2C commands are passed to the tube at
    ''' cI2CSlaveAddress, while the INT commands address the display board's own registers.
    ''' </summary>
    Private Const cCMDI2C_W As Integer = &H0
    Private Const cCMDI2C_R As Integer = &H1
    Private Const cCMDINT_W As Integer = &H2
    Private Const cCMDINT_R As Integer = &H3
    'To Display Board
    'Internal Commands
    Private Const cINT_VERSION As Integer = &H0
    Private Const cINT_IRQ As Integer = &H2
    Private Const cINT_VSENSE_P9V As Integer = &H10
    Private Const cINT_VSENSE_P5V As Integer = &H11
    Private Const cINT_VSENSE_N5V As Integer = &H12
    Private Const cINT_ISENSE_P9V As Integer = &H13
    Private Const cINT_ISENSE_P5V As Integer = &H14
    Private Const cINT_ISENSE_N5V As Integer = &H15
    ''' <summary>
    ''' TestDevicePresent writes 1 here to power the tube board.
    ''' </summary>
    Private Const cPOWER_RELAY As Integer = &H20
    'I2C Commands
    Private Const cI2CSlaveAddress As Integer = &H67
    'To Tube Board
    'Register Definitions
    'Register,Name,Access,Default,Comments
    Public Const cInterlock As Integer = &H0 'ro,0,Cumulative interlock inputs state (tube's view)
    'Bit 0 (0x01) - RW - Transient HV Deenergization Input (0 = Fault, 1 = No Fault)
    'Bit 1 (0x02) - RW - Thermal Switch Input (0 = Fault, 1 = No Fault)
    Public Const cEnable As Integer = &H1  'uint8,rw,0,0 = disable x-rays w/ proper shutdown procedure;1 = enable x-rays or an error in step up
    'high voltage supply;2 = disable x-rays due to interlock trip;4 = disable x-rays due to arc trip (possibly feedback from setting not being met)
    Public Const errorFlags As Integer = &H2  'bit field;0x01 = hvps bank A communication error;0x02 = hvps bank B communication error;0x04 = hvps bank A current low;
    '0x08 = hvps bank B current low;0x10 = hvps bank A voltage low (over-sag);0x20 = hvps bank B voltage low (over-sag);0x40=hvps bank A voltage high (reg loss);
    '0x80 = hvps bank B voltage high (reg loss);0x1000 = tube thermo-switch open (over temp trip);0x2000 = interlock open;0x0004 0000 = No XRay power;
    '0x0008 0000 = Overshoot;0x0010 0000 = Fast arc
    'Device Information
    Public Const cRegHWRev As Integer = &H3  'uint8,ro,1,hardware rev;firmware build denoted by second byte in X.YY string read for FWREV
    Public Const cRegFWRev As Integer = &H4  'uint16,ro,1,firmware rev
    Public Const cRegPN As Integer = &H5  'uint24,ro,140X1,Tube damage control = PC-XX, XX = tube voltage designate (see 140TVE0000 table for details)
    Public Const cRegMFRYear As Integer = &H6  'uint8,rw E,13,Year of manufacture (last two digits)
    Public Const cRegMFRMonth As Integer = &H7  'uint8,rw E,4,Month of manufacture (1-12)
    Public Const cRegMFRDay As Integer = &H8  'uint8,rw E,9,Day of the month of manufacture
    Public Const cRegTubeSN As Integer = &H9  'in32,ro,0,Tube unit (HV tank) serial number
    Public Const cRegPSSN As Integer = &HC  'uint24,ro E,0,Power supply ind. serial #
    'Temperature
    Public Const cRegTempCurrent As Integer = &HF  'int16,ro,-0x8000,Current temp in C.F (oil filled units) care should be taken on receiving end of data to
    Public Const cRegTempMax As Integer = &H11  'int16,rw volatile,-0x8000,Current temp in C.F (oil filled units) care should be taken on receiving end of data to check before interpolation of 0x7FFF = -0x8000 and set outputs accordingly, or store in register memory ignoring these values
    Public Const cRegTempMin As Integer = &H13  'int16,rw volatile,0x7FFF,Max temp listed as 0x7FFF because min reading is held down at 0x8000, so whenever a real temp was read, it would be lower
    'Output Constants
    Public Const cRegMaxWatts As Integer = &H16  'uint8,ro,12,Maximum current watts that can be delivered by the supply (calculated for each unit via KV_typ and uA_typ E-FS.list)
    Public Const cRegMinKV As Integer = &H17  'uint8,ro,0,KV_min
    Public Const cRegMinUA As Integer = &H18  'uint8,ro,0,uA_min
    Public Const cRegMaxKV As Integer = &H19  'uint8,ro,60,KV_max in kV
    Public Const cRegMaxUA As Integer = &H1A  'uint8,ro,200,uA_max in 10 uA's
    'Output Control
    Public Const cRegSetHV As Integer = &H1B  'uint16,rw,FFFF,Write register for High Voltage Setpoint in 10's of Volts (Value: 0-60000)
    Public Const cRegSetUA As Integer = &H1D  'uint16,rw,FFFF,Write register for High Voltage Current setpoint in 10's of uAmps (Value: 0-20000)
    Public Const cnegRegMonHV As Integer = &H1F  'uint16,ro,FFFF,Negative HVPS Voltage Monitor in 10's of Volts (Value: 0-60000)
    Public Const cnegRegMonUA As Integer = &H21  'uint16,ro,FFFF,Negative HVPS Current Monitor in 10's of uAmps (Value: 0-20000)
    Public Const cposRegMonHV As Integer = &H23  'uint16,ro,FFFF,Positive HVPS Voltage Monitor in 10's of Volts (Value: 0-60000)
    Public Const cposRegMonUA As Integer = &H25  'uint16,ro,FFFF,Positive HVPS Current Monitor in 10's of uAmps (Value: 0-20000)
    Public Const cRegRippleUA As Integer = &H27  'uint16,ro,0,High Voltage Current ripple
    Public Const cRegUnstableTimeLimit As Integer = &H28  'uint8,ro,0,Number of seconds that wasn't time stable. Will incriment once every second of instability
    Public Const cRegHVONSEC As Integer = &H29  'uint32,ro,0,Number of seconds the HV has been on
    Public Const cRegPWRONSEC As Integer = &H2D  'uint32,ro,0,Number of seconds that the power to the device has been on
    'Usage
    Public Const cRegUsageKV As Integer = &H31  'uint32,ro E,0,Usage = sum over operation time of ((Output voltage/KV_max) ^ 4) 1/10 sec; power of 4 to emphasize voltage's effect on life
    'Power Supply monitors
    Public Const cRegHVSupplyI As Integer = &H35  'uint8,ro E,0,Internal HV Supply current, in 1/10 Amps
    'PPE Registers A1 to BF
    'high voltage control
    Public Const cRegWatchDog As Integer = &H37  'uint8,watchdog reg send 0 to reset the elapsed milliseconds
    ''' <summary>
    ''' Bit 0 (0x01) is the HV-on bit that XRaysEnabled sets. Bit 1 (0x02) is the bit that
    ''' WatchDogEnabled toggles.
    ''' </summary>
    Public Const cRegHVEnable As Integer = &H38  'uint8,0 = don't turn on high voltage;1 = turn on high voltage, does not end current thyristor pulse;2 = turn on
    'low voltage
    Public Const cRegPowerDown As Integer = &H39  'uint8,0 = Low voltage on;1 = Low voltage off (use if you are going into a sleep mode for very long durations
    Public Const cRegMinSetHV As Integer = &H3A  'uint16,ro,1500
    Public Const cRegMaxSetHV As Integer = &H3C  'uint16,ro,60000,Min and Max options for the set Voltage, in 10's of Volts
    Public Const cRegMinSetUA As Integer = &H3E  'uint16,ro,20,Minimum Setting Limit (Lowest range) for the Set uA in 10's of uAmps
    Public Const cRegMaxSetUA As Integer = &H40  'uint16,ro,20000,Max options for the set uAmp, in 10's of uAmps
    Public Const cRegAdminWrite As Integer = &H42  'uint8,rw,0,Write 0xAA to this register to turn on the ability to change the PN, MFRDay, MFRMonth, and MFRYr and the Point information
    'reads 00 if something is off reads AAAA if calibration information can be written
    Public Const cRegMinTubeVLimit As Integer = &H43  'uint8,rw,cMaxTubeVLimit * 90 / 100,First Byte of Int16
    Public Const cRegMaxTubeVLimit As Integer = &H44  'uint8,rw,cMaxTubeVLimit * 110 / 100,Second Byte Of Int16
    Public Const cRegMinTubeILimit As Integer = &H45  'uint8,rw,cMaxTubeILimit * 90 / 100,First Byte of Int16
    Public Const cRegMaxTubeILimit As Integer = &H46  'uint8,rw,cMaxTubeVLimit * 110 / 100,Second Byte Of Int16
    'I2C and stability information
    Public Const cRegI2COverflow As Integer = &H47  'uint8,cumulative rw regaster of the counter for the number of I2C overflows that have happened
    Public Const cRegCurrentFaultValue As Integer = &H48  'uint16,ro, Private Constant is encoded in uint16 -> FFFF is No Communication Error, 16 Bit Number if Current Registry (HVPS) is higher than the Min Trip point for 100us continuously
    Public Const cRegVoltageFaultValue As Integer = &H4A  'uint16,ro, Private Constant is encoded in uint16 -> FFFF is No Communication Error, 16 Bit Number if Voltage Registry (HVPS) is higher than the Max Trip point for 100ns continuously
    'end of user-rw and other data registers
    'User RW Register
    Public Const cUserRegStartAddr As Integer = &H0
    ''' <summary>
    ''' 0x4C registers cover addresses 0x00-0x4B. The last one, cRegVoltageFaultValue at 0x4A, is
    ''' uint16 and takes 0x4A and 0x4B.
    ''' </summary>
    Public Const cUserRegCount As Integer = &H4C  'Set the start address and register count of the User Registers
    ''' <summary>
    ''' The kV...EN functions add these offsets to cAdminRegStartAddr. For example, cRegHVFaultEN
    ''' 0x0A addresses 0xAA. Numbers here overlap the block above (cRegDACWidth and cInterlock are
    ''' both 0), so the base decides which register is meant.
    ''' </summary>
    Public Const cRegDACWidth As Integer = &H0  'uint8,Read of Number of HV DAC Registers;constant vaue of one for original version board;two for 2xx family boards;put device into sleep case if value is nine or greater
    Public Const cRegADCWidth As Integer = &H1  'uint8,Number of ADC Ports for HV Return;constant vaue of three for original version board;two for 2xx
    Public Const cRegScaleHV As Integer = &H2  'uint8,chip input voltage = value/255 * Vref;as function of Vref;cScaleHV(0) = Floor[255 * cHVScaleFactor * (5V - cRefLow No Gain) / (VRef - VRefLow)]
    Public Const cRegScaleUA As Integer = &H3  'uint8,ADC input voltage = value/255 * Vref;as function of Vref;cScaleHV(EvenNum) = Floor[255 * cUAScaleFactor * (5V - VRefLow) / (5 * Gain)]
    'HV Emissions
    'HV Regulation options
    Public Const cRegSetAdjEN As Integer = &H8  'float,enable;1 sets cEnable to 02 to turn X-Rays on after SetHV is within 5% of set HV
    Public Const cRegMonAdjEN As Integer = &H9  'float,enable;1 automatically adjusts SetHV to match slightly different MonHV to maintain constant output
    Public Const cRegHVFaultEN As Integer = &HA  'bool,EN,Enable disable trips to x-ray enable off
    Public Const cRegMonAvgCNT As Integer = &HB  'uint8,ro, 2^Value = # of ADC reads are averaged by the uPCtlr for each HVMon and UAMon
    Public Const cRegUAOnDelay As Integer = &HC  'uint16,int 10us / bit,Number of iintervals of 10us to wait before heating up the currnet to avoid Ripple in the current
    Public Const cRegHVRampRate As Integer = &HD  'uint8,ro,The speed of the HV ramp from the default level to the SetHV.  Each interval is 50ns
    Public Const cRegUARampRate As Integer = &HE  'uint8,ro,The speed in whcih the current ramps up from zero to the SetUA.  ach interval is 5ms
    Public Const cRegHVSupplyV As Integer = &HF  'uint8,ro E,0,Internal HV Supply voltage, in increments of 3.076 V (30.76 V full scale), value of 255 = 784.8 V.  Internally high Voltage
    'Adjustment due to HV Supply rerouting change VoltsOutmon from 65535 to 30769 in PC-50
    'Ripple data
    Public Const cRegRippleHVMon As Integer = &H11  'avg abs(error) for last n measurements
    Public Const cRegRippleUAMon As Integer = &H12  'avg abs(error) for last n measureemnts
    Public Const cRegOffsetHV As Integer = &H13  'uint8,volts offset of value (internal government)  when seen a high ration of ADC readings have one bit off
    Public Const cRegOffsetUA As Integer = &H14  'uint8,1/20 uA offset of value
    'Out of Range Errors
    Public Const cRegInterlockCNT As Integer = &H20  'Values 0x0x0 - 0xFFFF are valid
    Public Const cRegUnstableCNT As Integer = &H22  'Values 0x0x0 - 0xFFFF are valid
    Public Const cRegHVFaultCNT As Integer = &H24  'Values 0x0x0 - 0xFFFF are valid
    Public Const cRegOverTempCNT As Integer = &H26  'Values 0x0x0 - 0xFFFF are valid
    Public Const cRegUnderTempCNT As Integer = &H28  'Values 0x0x0 - 0xFFFF are valid
    Public Const cRegWatchDogCNT As Integer = &H2A  'Values 0x0x0 - 0xFFFF are valid
    Public Const cRegOverShootCNT As Integer = &H2C  'Values 0x0x0 - 0xFFFF are valid
    Public Const cRegBootCNT As Integer = &H2E  'Values 0x0x0 - 0xFFFF are valid
    Public Const cRegHVENCNT As Integer = &H30  'Values 0x0x0 - 0xFFFF are valid
    Public Const cRegOverRangeCNT As Integer = &H40  'uint8,ro E,0,Number of ADC reads that were at highest range (300uA) for I2C feedback data reads
    'Other
    Public Const cRegRDACPotRead As Integer = &H48  'ro, ADC character read of cRegRDACPotWrite if Rewritten, Answer in unsigned percent 30 ohms plus answer/255 times 100 ohms for total resisitance (0x100 = 130 ohms)
    Public Const cRegRDACPotWrite As Integer = &H4A  'wo, Write the ADC character if Rewritten
    Public Const cRegRDACIndexRead As Integer = &H4C  'The Value of the RDACPotRegisters that is stored in the EEPROM 0x80-0x9B reserved for the RDAC Registers.  The register addresses are stored in order of the values in the RDACPotRegisters
    Public Const cRegRDACBurn As Integer = &H4D  'Reads whether the RDACPotContents can be rewritten yet;Writing a value will load the RDAC to the EEPROM; reading the value will tell you if the Rewrite function is available
    Public Const cRegFWREVDEC As Integer = &H50  'Last two digits of Firmware
    Public Const cRegBootStatus As Integer = &H58  'Interger Value of Bootloader status.  0xAA means that the loader software is active, all other integer values that can be stored as one-byte are how many times the value has been corsed into the status register
    Public Const cRegResetEEPROM As Integer = &H59  'Write 0x02 to erase EEPROM;0x01 to Load EEPROM from Device
    Public Const cRegAdminADDR As Integer = &H5A  'ADDR of EEPROM Register For the Admin Menu
    Public Const cRegBootLoader As Integer = &H5B  'Write AA to turn on Boot Loader;AA to turn on loader and then write register cRESETDEVICE to enter bootloader
    Public Const cRegResetDevice As Integer = &H5C  'Write Value to reset tube (it wont respond to I2C commends for a while)
    Public Const cRegLoadEEPROM As Integer = &H5D  'Write 0x01 to load the EEPROM contents into device
    Public Const cRegEEPage As Integer = &H5E  'Page of EEPROM
    'EEPROM Admin Register Range A0-FF
    Public Const cAdminRegStartAddr As Integer = &HA0
    ''' <summary>
    ''' 0xA0 + 0x60 = 0x100, so this range ends exactly at 0xFF.
    ''' </summary>
    Public Const cAdminRegCount As Integer = &H60  'Set the start address and register count of the Admin EEPROM Registers
    Public Const cAdminNew As Integer = &HFF  'If value of admin register is not 64 or 0, it defaults to  this
    Public Const cAdminYes As Integer = &H5A  'This is the yes value for the admin registers, can be written to be turning multiple admin registers
    Public Const cAdminNo As Integer = &H0  'This is the no value for the admin registers, can be written to be turning multiple admin registers
    '-----------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_GetDeviceList() As List(Of String)
        '-----------------------------------------------------------------------------------------------------
        'Dimension variables
        Dim vi As Integer
        Dim vNumDevices As Integer
        Dim vDeviceList() As FTD2XX_NET.FTDI.FT_DEVICE_INFO_NODE
        Dim vdevicelistOfSNFor120KV As New List(Of String)
        'Find and GetSerial Numbers of [120KV USB] devices connected to system
        Try
            'Get the number of FTDI Device
            vFTStatus = vFTDI.GetNumberOfDevices(vNumDevices)
            'Check Status
            If vFTStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Throw New Exception("GetDeviceList Error - getting number of devices")
            End If
            'Allocate array of device info structs
            ReDim vDeviceList(vNumDevices - 1)
            'Populate device list
            vFTStatus = vFTDI.GetDeviceList(vDeviceList)
            If vFTStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Throw New Exception("GetDeviceList Error - getting device list")
            End If
            'Go through the List of devices and return only the 120KV USB
            For vi = 0 To vNumDevices - 1
                ' The match is on the FTDI description string. The serial numbers collected are
                ' what l20KV_Connect takes.
                If vDeviceList(vi).Description.Contains("120KV USB") Then
                    vdevicelistOfSNFor120KV.Add(vDeviceList(vi).SerialNumber)
                End If
            Next
        Catch ex As Exception
            vl20KV_Error = ex.Message
            ' Callers must test for Nothing, which means the enumeration failed. An empty list
            ' means no matching board.
            vdevicelistOfSNFor120KV = Nothing
        End Try
        Return vdevicelistOfSNFor120KV
    End Function
    '-----------------------------------------------------------------------------------------------------


    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_Connect(ByVal vSerialNumber As String) As Boolean
        '-----------------------------------------------------------------------------------------------------
        Dim vStatus As Boolean = True
        Dim vOpened As Boolean = False
        Try
            ' All later calls use the handle opened here until l20KV_Disconnect closes it.
            vFTStatus = vFTDI.OpenBySerialNumber(vSerialNumber)
            If vFTStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Throw New Exception("Connect - open device " & vSerialNumber & " error")
            End If
            vOpened = True
            vFTStatus = vFTDI.SetBaudRate(115200)
            If vFTStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Throw New Exception("Connect - setting baudrate error")
            End If
            vFTStatus = vFTDI.SetDataCharacteristics(FTD2XX_NET.FTDI.FT_DATA_BITS.FT_BITS_8, FTD2XX_NET.FTDI.FT_STOP_BITS.FT_STOP_BITS_1, FTD2XX_NET.FTDI.FT_PARITY.FT_PARITY_NONE)
            If vFTStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Throw New Exception("Connect - setting data characteristics error")
            End If
            vFTStatus = vFTDI.SetFlowControl(FTD2XX_NET.FTDI.FT_FLOW_CONTROL.FT_FLOW_NONE, 0, 0)
            If vFTStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Throw New Exception("Connect - setting flow control error")
            End If
            ' In FTD2XX_NET these are the read and write timeouts in ms. Reply waits are governed
            ' by ReceiveData's own cCommTimeOut instead.
            vFTStatus = vFTDI.SetTimeouts(5000, 1000)
            If vFTStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Throw New Exception("Connect - setting timeouts error")
            End If
        Catch ex As Exception
            vl20KV_Error = ex.Message
            'A board that opened but could not be set up is closed again, so it is not left held
            If vOpened Then vFTDI.Close()
            vStatus = False
        End Try
        Return vStatus
    End Function
    '-----------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_Disconnect()
        '-----------------------------------------------------------------------------------------------------
        'Dimension variables
        Dim vStatus As Boolean = True
        Try
            'Close the port
            vFTStatus = vFTDI.Close()
            If vFTStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Throw New Exception("Disconnect - close error")
            End If
        Catch ex As Exception
            vl20KV_Error = ex.Message
            vStatus = False
        End Try
        Return vStatus
    End Function
    '-----------------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_SendData(ByVal vData() As Byte) As Boolean
        '-----------------------------------------------------------------------------------------------------
        'Dimension variables
        Dim vbytesWrittenCounter As UInt32 = 0
        Dim vStatus As Boolean = True
        Try
            'Note: the baudrate determines this frequency of transfer.  Perhaps should match this more
            'closely to the number of bytes begin transmitted, especially for the data send
            vFTStatus = vFTDI.Write(vData, vData.Length, vbytesWrittenCounter)
            If vFTStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Throw New Exception("SendData - write communication error")
            End If
        Catch ex As Exception
            vl20KV_Error = ex.Message
            vStatus = False
        End Try
        Return vStatus
    End Function
    '-----------------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_I2CSendByte(ByVal vRegister As Byte, ByVal vByte As Byte)
        '-----------------------------------------------------------------------------------------------------
        Dim vSend() As Byte
        Dim vStatus As Boolean
        Dim vReceive() As Byte
        Try
            'Fill SendBytes array
            ReDim vSend(7 - 1)
            vSend(0) = cCMDSTART
            vSend(1) = cCMDI2C_W
            vSend(2) = 0
            ' A count of 3 covers the slave address, the register and the one data byte.
            vSend(3) = 3
            vSend(4) = cI2CSlaveAddress
            vSend(5) = vRegister
            vSend(6) = vByte
            'Send the data
            vStatus = l20KV_SendData(vSend)
            If vStatus = False Then
                Throw New Exception("I2CSendByte - tube communication SendData error I2C-w")
            End If
            'Read response and Verify command was sent
            vReceive = l20KV_ReceiveData()
            ' A nonzero first data byte is taken as the acknowledgement of the write. If the reply
            ' timed out before that byte, indexing throws, and the Catch stores the message.
            If (vReceive(4) = 0) Then
                Throw New Exception("I2CSendByte - tube communication ReceiveData error I2C-w")
            End If
            'Return values
            Return 1
        Catch ex As Exception
            vl20KV_Error = ex.Message
            ' Success returns 1 and failure returns Nothing, with the message left in
            ' vl20KV_Error.
            Return Nothing
        End Try
    End Function
    Public Function l20KV_I2CSendBytes(ByVal vRegister As Byte, ByVal vByte() As Byte)
        '-----------------------------------------------------------------------------------------------------
        Dim vSend() As Byte
        Dim vReceive() As Byte
        Dim vStatus As Boolean
        Try
            ' The count covers the slave address and register byte plus the data. For two data
            ' bytes the count is 4 and the frame is 8 bytes long. Lengths above 65533 lose their
            ' upper bytes, because only two count bytes are sent.
            Dim vCount() As Byte = BitConverter.GetBytes(vByte.Length + 2)
            'Fill SendBytes array
            ReDim vSend(6 + vByte.Length - 1)
            vSend(0) = cCMDSTART
            vSend(1) = cCMDI2C_W
            vSend(2) = vCount(1)
            vSend(3) = vCount(0)
            vSend(4) = cI2CSlaveAddress
            vSend(5) = vRegister
            Array.Copy(vByte, 0, vSend, 6, vByte.Length)
            'Send the data
            vStatus = l20KV_SendData(vSend)
            If vStatus = False Then
                Throw New Exception("I2CSendByte - tube communication SendData error I2C-w")
            End If
            'Read response and Verify command was sent
            vReceive = l20KV_ReceiveData()
            If (vReceive(4) = 0) Then
                Throw New Exception("I2CSendByte - tube communication ReceiveData error I2C-w")
            End If
            'Return values
            Return 1
        Catch ex As Exception
            vl20KV_Error = ex.Message
            Return Nothing
        End Try
    End Function
    Public Sub l20KV_I2CSendUInt16(ByVal vRegAddress As Byte, ByVal vData As UInt16)
        Dim ltemp As UInt16
        ' The low byte is sent first, matching I2CReadInt16. For example, 0x1234 goes out as 0x34,
        ' 0x12.
        Dim ltempout(2 - 1) As Byte

        ltemp = vData >> 8  'MSB shifted right to MSB
        ltempout(1) = CByte(ltemp)
        ltemp = vData And &HFF  'LSB
        ltempout(0) = CByte(ltemp)
        l20KV_I2CSendBytes(vRegAddress, ltempout)
    End Sub
    Public Sub l20KV_I2CSendUInt24(ByVal vRegAddress As Byte, ByVal vData As UInt32)
        Dim ltemp As UInt32
        Dim ltempout(3 - 1) As Byte

        ' Masking to 24 bits keeps vData >> 16 at or below 0xFF, so CByte cannot overflow. Bits
        ' above 24 are dropped, so 0x123456 goes out as 0x56, 0x34, 0x12.
        vData = vData And &HFFFFFF
        ltemp = vData >> 16  'MSB byte shifted right by 16 bit to LSB
        ltempout(2) = CByte(ltemp)
        ltemp = vData And &HFFFF  'clear MSB byte
        ltemp = ltemp >> 8
        ltempout(1) = CByte(ltemp)
        ltemp = vData And &HFF
        ltempout(0) = CByte(ltemp)
        l20KV_I2CSendBytes(vRegAddress, ltempout)
    End Sub
    Public Sub l20KV_I2CSendUInt32(ByVal vRegAddress As Byte, ByVal vData As UInt64)
        Dim ltemp As UInt64
        Dim ltempout(4 - 1) As Byte

        ' The input is UInt64, so anything above 0xFFFFFFFF is cut to its low 32 bits. Each masked
        ' shift then stays within a byte for CByte.
        vData = vData And &HFFFFFFFFL
        ltemp = vData >> 24  'MSB byte shifted right by 24 bit to LSB
        ltempout(3) = CByte(ltemp)
        vData = vData And &HFFFFFFL  'clear MSB byte
        ltemp = vData >> 16
        ltempout(2) = CByte(ltemp)
        vData = vData And &HFFFFL
        ltemp = vData >> 8
        ltempout(1) = CByte(ltemp)
        ltemp = vData And &HFFL
        ltempout(0) = CByte(ltemp)
        l20KV_I2CSendBytes(vRegAddress, ltempout)
    End Sub
    'End of send functions
    Public Function l20KV_I2CSetRegister(ByVal vRegister)
        '-----------------------------------------------------------------------------------------------------
        Dim vSend() As Byte
        Dim vStatus As Boolean
        Dim vReceive() As Byte
        Try
            'Fill SendBytes array
            ReDim vSend(6 - 1)
            vSend(0) = cCMDSTART
            vSend(1) = cCMDI2C_W
            vSend(2) = 0
            ' A count of 2 covers only the slave address and the register. No data is written, so
            ' this just moves the tube's register pointer, as the first step of I2CReadData does.
            vSend(3) = 2
            vSend(4) = cI2CSlaveAddress
            vSend(5) = vRegister
            'Send the data
            vStatus = l20KV_SendData(vSend)
            If vStatus = False Then
                Throw New Exception("I2CSendByte - tube communication SendData error I2C-w")
            End If
            'Read response and Verify command was sent
            vReceive = l20KV_ReceiveData()
            If (vReceive(4) = 0) Then
                Throw New Exception("I2CSendByte - tube communication ReceiveData error I2C-w")
            End If
            'Return values
            Return 1
        Catch ex As Exception
            vl20KV_Error = ex.Message
            Return Nothing
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_ReceiveData() As Byte()
        '-----------------------------------------------------------------------------------------------------
        Dim vTempByte(0) As Byte
        Dim vReceive() As Byte
        Dim vWatch As New Stopwatch
        Dim vBufferFull As Boolean = False
        Dim vReceiveLength As UInt32
        Dim vAvailableBytes As Integer
        Dim vblocklength As Integer
        Dim vPos As Integer
        Dim vBytesRecieved As Integer = 4
        ReDim vReceive(4 - 1)
        vWatch.Start()
        'Read with timeout
        Do Until vBufferFull Or vWatch.ElapsedMilliseconds >= cCommTimeOut
            'Read in 1 bytes
            vFTStatus = vFTDI.GetRxBytesAvailable(vAvailableBytes)
            If vFTStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                If vAvailableBytes > 0 Then
                    vFTStatus = vFTDI.Read(vTempByte, 1, vReceiveLength)
                    If vFTStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                        'Get header and load all the data
                        If vReceiveLength > 0 Then
                            Select Case vPos
                                Case 0
                                    'Buffer token
                                    vReceive(0) = vTempByte(0)
                                    ' Until a 0x1B arrives, each incoming byte overwrites
                                    ' vReceive(0) and is dropped, so stray bytes left from an
                                    ' earlier exchange are skipped rather than taken as a header.
                                    If vTempByte(0) = cCMDSTART Then
                                        vPos = 1
                                    End If
                                Case 1
                                    'Buffer response
                                    vReceive(1) = vTempByte(0)
                                    vPos = 2
                                Case 2
                                    'Buffer MSB of Count
                                    vReceive(2) = vTempByte(0)
                                    vPos = 3
                                Case 3
                                    'Buffer LSB of Count
                                    vReceive(3) = vTempByte(0)
                                    ' The count is big-endian on the wire. For example, 0x00 0x02
                                    ' gives vblocklength 2, and the array grows to indexes 0-5:
                                    ' four header bytes plus two data bytes.
                                    vblocklength = vReceive(2) * 256 + vReceive(3)
                                    ReDim Preserve vReceive(vblocklength + 3)
                                    vPos = 4
                                Case 4
                                    'Buffer Data
                                    vReceive(vBytesRecieved) = vTempByte(0)
                                    vBytesRecieved += 1
                                    'Verify buffer is full
                                    If vBytesRecieved > vblocklength + 3 Then
                                        vBufferFull = True
                                    End If
                            End Select
                        End If
                    End If
                End If
            End If
        Loop
        ' On timeout the array is cut to the bytes that arrived, often only the 4-byte header, so a
        ' reply whose data stopped short is shorter than its count says. Callers detect this either
        ' by checking Length or by the IndexOutOfRangeException thrown when they index past it.
        ReDim Preserve vReceive(vBytesRecieved - 1)
        Return vReceive
    End Function
    '-----------------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_TestDevicePresent() As Boolean
        '-----------------------------------------------------------------------------------------------------
        'Dimension Variables
        Dim vSend(5 - 1) As Byte
        Dim vReceive() As Byte
        Dim vSend2(6 - 1) As Byte
        Try
            'Fill SendBytes array
            vSend(0) = cCMDSTART
            vSend(1) = cCMDINT_R
            vSend(2) = 0
            vSend(3) = 1
            vSend(4) = cINT_VERSION
            'Send the data
            l20KV_SendData(vSend)
            'Read response and Verify command was sent
            vReceive = l20KV_ReceiveData()
            ' A length of 6 means the header plus the two data bytes of a count-2 reply. A short
            ' or timed-out reply ends up here instead of throwing.
            If vReceive.Length = 6 Then
                vSend2(0) = cCMDSTART
                vSend2(1) = cCMDINT_W
                vSend2(2) = 0
                vSend2(3) = 2
                vSend2(4) = cPOWER_RELAY
                vSend2(5) = 1
                ' There is a 100 ms pause between the version reply and the relay command.
                Threading.Thread.Sleep(100)
                l20KV_SendData(vSend2)
                vReceive = l20KV_ReceiveData()
                ' The relay reply is read but not checked. True is returned after a further
                ' cCommTimeOut wait, based only on the version reply.
                Threading.Thread.Sleep(cCommTimeOut)
                Return True
            Else
                vl20KV_Error = "TestDevicePresent - communication error"
                Return False
            End If
        Catch ex As Exception
            vl20KV_Error = ex.Message
            Return False
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------

    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_TestTubePresent() As Boolean
        '-----------------------------------------------------------------------------------------------------
        Dim vSend() As Byte
        Dim vStatus As Boolean
        Dim vReceive() As Byte
        Try
            ReDim vSend(6 - 1)
            'Send the "Test Present"
            vSend(0) = cCMDSTART
            vSend(1) = cCMDI2C_W
            vSend(2) = 0
            vSend(3) = 2
            vSend(4) = cI2CSlaveAddress
            vSend(5) = cRegFWRev
            'Send the data
            vStatus = l20KV_SendData(vSend)
            If vStatus = False Then
                Throw New Exception("TestTubePresent - tube communication SendData error I2C-w")
            End If
            'Read response and Verify answer recieved
            vReceive = l20KV_ReceiveData()
            ' The FW revision value itself is not used. Only an acknowledged pointer write
            ' followed by a non-empty read counts as the tube being present.
            If (vReceive(4) = 0) Then
                Throw New Exception("TestTubePresent - tube communication ReceiveData error I2C-w")
            End If
            'Send the Test Present
            If vReceive(4) <> 0 Then
                ReDim vSend(5 - 1)
                vSend(0) = cCMDSTART
                vSend(1) = cCMDI2C_R
                vSend(2) = 0
                vSend(3) = 1
                vSend(4) = cI2CSlaveAddress
                'Send the data
                vStatus = l20KV_SendData(vSend)
                If vStatus = False Then
                    Throw New Exception("TestTubePresent - tube communication SendData error I2C-r")
                End If
                'Read response and Verify answer recieved
                vReceive = l20KV_ReceiveData()
                ' Count bytes of zero mean the tube returned no data.
                If ((vReceive(2) = 0) And (vReceive(3) = 0)) Then
                    Throw New Exception("TestTubePresent - tube communication ReceiveData error I2C-r")
                End If
            End If
        Catch ex As Exception
            vl20KV_Error = ex.Message
            Return False
        End Try
        Return True
    End Function
    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_I2CReadData(ByVal vStartAddress As Byte, ByVal vCount As Integer) As Byte()
        '-----------------------------------------------------------------------------------------------------
        Dim vSend() As Byte
        Dim vReceive() As Byte
        Dim vStatus As Boolean
        ' BitConverter follows machine byte order. On little-endian Windows, element 0 is the low
        ' byte and element 1 the high byte, so the frame below gets the high byte first.
        Dim vByteCount() As Byte = BitConverter.GetBytes(vCount)
        Try
            'Fill SendBytes array
            ReDim vSend(6 - 1)
            ' A read takes two frames. First an address-only I2C write sets the tube's register
            ' pointer, then the read request fetches vCount bytes starting from that register.
            vSend(0) = cCMDSTART
            vSend(1) = cCMDI2C_W
            vSend(2) = 0
            vSend(3) = 2
            vSend(4) = cI2CSlaveAddress
            vSend(5) = vStartAddress
            'Send the data
            vStatus = l20KV_SendData(vSend)
            If vStatus = False Then
                Throw New Exception("I2CReadData - tube communication SendData error I2C-w")
            End If
            'Read response and Verify answer recieved
            vReceive = l20KV_ReceiveData()
            If (vReceive(4) = 0) Then
                Throw New Exception("I2CReadData - tube communication ReceiveData error I2C-w")
            End If
            'Send the read request
            If vReceive(4) <> 0 Then
                ReDim vSend(5 - 1)
                vSend(0) = cCMDSTART
                vSend(1) = cCMDI2C_R
                ' For an I2C read, the count field carries how many bytes to fetch, not the
                ' payload length; the payload is only the slave address. For example, I2CReadInt16
                ' sends a count of 0x0002.
                vSend(2) = vByteCount(1)
                vSend(3) = vByteCount(0)
                vSend(4) = cI2CSlaveAddress
                'Send the data
                vStatus = l20KV_SendData(vSend)
                If vStatus = False Then
                    Throw New Exception("I2CReadData - tube communication SendData error I2C-r")
                End If
                'Read response and Verify answer recieved
                vReceive = l20KV_ReceiveData()
                ' Count bytes of zero mean the tube returned no data, and a frame shorter than the
                ' header plus vCount bytes means its data stopped short.
                If ((vReceive(2) = 0) And (vReceive(3) = 0)) Or (vReceive.Length < vCount + 4) Then
                    Throw New Exception("I2CReadData - tube communication ReceiveData error I2C-r")
                End If
            End If
            ' The returned frame still includes the 4-byte header, so the data bytes start at
            ' index 4. Nothing is returned on any failure.
            Return vReceive
        Catch ex As Exception
            vl20KV_Error = ex.Message
            Return Nothing
        End Try
    End Function
    'Read functions
    Public Function l20KV_I2CReadByte(ByVal vStartAddress As Byte) As Byte
        '-----------------------------------------------------------------------------------------------------
        Dim vReceive() As Byte
        Dim vReturn As Byte

        vReceive = l20KV_I2CReadData(vStartAddress, 1)
        ' If I2CReadData failed it returned Nothing, so indexing here throws out of this function.
        ' There is no Try here, so the caller has to catch it, as WatchDogEnabled does.
        vReturn = vReceive(4)
        Return vReturn
    End Function

    Public Function l20KV_I2CReadInt16(ByVal vStartAddress As Byte) As UInt16
        '-----------------------------------------------------------------------------------------------------
        Dim vReceive() As Byte
        Dim vReturn As UInt16

        vReceive = l20KV_I2CReadData(vStartAddress, 2)
        ' Multi-byte registers are little-endian. Data bytes 0x34 then 0x12 give 0x1234.
        vReturn = vReceive(5)
        vReturn = vReturn << 8
        vReturn = vReturn + vReceive(4)
        Return vReturn
    End Function
    Public Function l20KV_I2CReadInt24(ByVal vStartAddress As Byte) As UInt32
        '-----------------------------------------------------------------------------------------------------
        Dim vReceive() As Byte
        Dim vReturn As UInt32

        vReceive = l20KV_I2CReadData(vStartAddress, 3)
        ' Three data bytes 0x56, 0x34, 0x12 give 0x123456.
        vReturn = vReceive(6)
        vReturn = vReturn << 8
        vReturn = vReturn + vReceive(5)
        vReturn = vReturn << 8
        vReturn = vReturn + vReceive(4)
        Return vReturn
    End Function
    Public Function l20KV_I2CReadInt32(ByVal vStartAddress As Byte) As UInt32
        '-----------------------------------------------------------------------------------------------------
        Dim vReceive() As Byte
        Dim vReturn As UInt32

        vReceive = l20KV_I2CReadData(vStartAddress, 4)
        ' Four data bytes 0x78, 0x56, 0x34, 0x12 give 0x12345678.
        vReturn = vReceive(7)
        vReturn = vReturn << 8
        vReturn = vReturn + vReceive(6)
        vReturn = vReturn << 8
        vReturn = vReturn + vReceive(5)
        vReturn = vReturn << 8
        vReturn = vReturn + vReceive(4)
        Return vReturn
    End Function
    '-----------------------------------------------------------------------------------------------------
    'End of Read Functions
    'Control Functions
    '-----------------------------------------------------------------------------------------------------
    Public Function l20KV_ReadEnable()
        '-----------------------------------------------------------------------------------------------------
        'Dimension Variables
        Dim vSend(5 - 1) As Byte
        Dim vReceive() As Byte
        Try
            'Fill SendBuffer Values
            vSend(0) = cCMDSTART
            vSend(1) = cCMDINT_R
            vSend(2) = 0
            vSend(3) = 1
            vSend(4) = cEnable
            'Send Data
            l20KV_SendData(vSend)
            'Recieve Data
            vReceive = l20KV_ReceiveData()
            ' Index 5 is the second data byte of the count-2 reply. The caller gets a Byte,
            ' Nothing for a wrong-length reply, or False after an exception, and must tell these
            ' apart.
            If vReceive.Length = 6 Then
                Return vReceive(5)
            Else
                vl20KV_Error = "TestDevicePresent - communication error"
                Return Nothing
            End If
        Catch ex As Exception
            vl20KV_Error = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' As with ReadEnable, the result is the second reply data byte, Nothing, or False.
    ''' </summary>
    Public Function I20KV_SetEnable(ByVal vState As Integer)
        '-----------------------------------------------------------------------------------------------------
        'Dimension Variables
        Dim vSend(6 - 1) As Byte
        Dim vReceive() As Byte
        Try
            'Fill SendBuffer Values
            vSend(0) = cCMDSTART
            vSend(1) = cCMDINT_W
            vSend(2) = 0
            vSend(3) = 2
            vSend(4) = cEnable
            ' CByte raises OverflowException for values outside 0-255. The Catch turns that into a
            ' False return before anything is sent.
            vSend(5) = CByte(vState)
            'Send Data
            l20KV_SendData(vSend)
            'Recieve Data
            vReceive = l20KV_ReceiveData()
            If vReceive.Length = 6 Then
                Return vReceive(5)
            Else
                vl20KV_Error = "TestDevicePresent - communication error"
                Return Nothing
            End If
        Catch ex As Exception
            vl20KV_Error = ex.Message
            Return False
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------
    'Specific Register Writing
    'Register Address,Name,Default,Access,Range
    Public Function l20KV_WatchDogPing()
        '-----------------------------------------------------------------------------------------------------
        Return l20KV_I2CSendByte(cRegWatchDog, &H0)
    End Function
    Public Function l20KV_WatchDogEnabled(ByVal vEnabled As Boolean)
        '-----------------------------------------------------------------------------------------------------
        Dim vData As Byte
        Try
            ' This is read-modify-write, so only bit 0x02 changes and the other bits of
            ' cRegHVEnable are written back as read. For example, 0x01 with vEnabled True becomes
            ' 0x03.
            vData = l20KV_I2CReadByte(cRegHVEnable)
            If vEnabled Then
                vData = vData Or &H2
            Else
                vData = vData And Not &H2
            End If
            Return l20KV_I2CSendByte(cRegHVEnable, vData)
        Catch ex As Exception
            vl20KV_Error = "WatchDogEnabled - " & ex.Message
            Return Nothing
        End Try
    End Function
    '-----------------------------------------------------------------------------------------------------

    Public Function l20KV_kVFaultEN(ByVal vValue As Integer)
        '-----------------------------------------------------------------------------------------------------
        Return l20KV_I2CSendByte(cAdminRegStartAddr + cRegHVFaultEN, CByte(vValue))
    End Function
    Public Function l20KV_kVSetAdjustEN(ByVal vValue As Integer)
        '-----------------------------------------------------------------------------------------------------
        Return l20KV_I2CSendByte(cAdminRegStartAddr + cRegSetAdjEN, CByte(vValue))
    End Function
    Public Function l20KV_kVMonAdjustEN(ByVal vValue As Integer)
        '-----------------------------------------------------------------------------------------------------
        Return l20KV_I2CSendByte(cAdminRegStartAddr + cRegMonAdjEN, CByte(vValue))
    End Function
    Public Function l20KV_XRaysEnabled(ByVal vBool As Boolean)
        '-----------------------------------------------------------------------------------------------------
        Dim vByte As Byte
        ' A failed read throws here with no Try in this function, so the exception reaches the
        ' caller.
        vByte = l20KV_I2CReadByte(cRegHVEnable)
        ' Only the watchdog bit (0x02) is kept, and bit 0 is then set from vBool. Bits above 1 are
        ' always written as zero. For example, 0x03 with vBool False becomes 0x02.
        vByte = (vByte And &H2) >> 1
        If vBool Then
            If vByte Then
                vByte = &H3
            Else
                vByte = &H1
            End If
        Else
            If vByte Then
                vByte = &H2
            Else
                vByte = &H0
            End If
        End If
        Return l20KV_I2CSendByte(cRegHVEnable, vByte)
    End Function
    'End Control functions
    'Admin Functions
    Public Function l20KV_AdminMode(ByVal vBool As Boolean)
        Const cADMINREGCONTROL As Integer = &HFA
        Select Case vBool
            Case False
                Return l20KV_I2CSendByte(cADMINREGCONTROL, cAdminNo)
            Case True
                Return l20KV_I2CSendByte(cADMINREGCONTROL, cAdminYes)
        End Select
        Return 1
    End Function
    Public Function l20KV_SetEEPage(ByVal vPage As Integer) As Integer
        '-----------------------------------------------------------------------------------------------------
        l20KV_I2CSendUInt16(&HFE, CUShort(vPage))
        ' The value read back is returned, so the caller can compare it with vPage to confirm the
        ' write took effect.
        l20KV_SetEEPage = l20KV_I2CReadInt16(&HFE)
    End Function

End Module

'Stand-in for FTDI's FTD2XX_NET wrapper: no driver and no USB device. It plays the attached
'120KV USB boards, each with its 120KV500uA display board and the tube behind it on I2C, and
'answers the module's frames from their registers. On real hardware FTDI's own FTD2XX_NET.dll
'is referenced in its place.
Namespace FTD2XX_NET
    Public Class FTDI
        Public Enum FT_STATUS
            FT_OK
            FT_DEVICE_NOT_FOUND
            FT_DEVICE_NOT_OPENED
        End Enum
        Public Enum FT_DATA_BITS
            FT_BITS_8 = 8
        End Enum
        Public Enum FT_STOP_BITS
            FT_STOP_BITS_1 = 0
        End Enum
        Public Enum FT_PARITY
            FT_PARITY_NONE = 0
        End Enum
        Public Enum FT_FLOW_CONTROL
            FT_FLOW_NONE = 0
        End Enum
        ''' <summary>
        ''' One attached device. The registers are those of its display board and of its tube.
        ''' </summary>
        Public Class FT_DEVICE_INFO_NODE
            Public Description As String
            Public SerialNumber As String
            Public ReadOnly DisplayRegisters(256 - 1) As Byte
            Public ReadOnly TubeRegisters(256 - 1) As Byte
            Public TubePointer As Integer
            ''' <summary>
            ''' Reply bytes the line still carries before it drops, as when a cable is pulled
            ''' mid-frame; -1 while it holds. Tests may set it, and it holds again once reopened.
            ''' </summary>
            Public BytesBeforeDrop As Integer = -1
            Public Sub New(ByVal vDescription As String, ByVal vSerialNumber As String)
                Description = vDescription
                SerialNumber = vSerialNumber
                'Nonzero display board version
                DisplayRegisters(&H0) = 1
            End Sub
        End Class
        'Frame tokens and the registers the boards answer with
        Private Const cCMDSTART As Byte = &H1B
        Private Const cCMDI2C_W As Byte = &H0
        Private Const cCMDI2C_R As Byte = &H1
        Private Const cCMDINT_W As Byte = &H2
        Private Const cCMDINT_R As Byte = &H3
        Private Const cPOWER_RELAY As Integer = &H20
        Private Const cI2CSlaveAddress As Byte = &H67
        ''' <summary>
        ''' The attached devices. Tests may change this list.
        ''' </summary>
        Public Shared ReadOnly Devices As New List(Of FT_DEVICE_INFO_NODE) From {
            New FT_DEVICE_INFO_NODE("120KV USB", "KV120001"),
            New FT_DEVICE_INFO_NODE("120KV USB", "KV120002"),
            New FT_DEVICE_INFO_NODE("FT232R USB UART", "FT000001")}
        Private vOpen As FT_DEVICE_INFO_NODE
        Private ReadOnly vReplies As New Queue(Of Byte)
        '-----------------------------------------------------------------------------------------------------
        Public Function GetNumberOfDevices(ByRef vDeviceCount As Integer) As FT_STATUS
            vDeviceCount = Devices.Count
            Return FT_STATUS.FT_OK
        End Function
        Public Function GetDeviceList(ByVal vDeviceList() As FT_DEVICE_INFO_NODE) As FT_STATUS
            Devices.CopyTo(0, vDeviceList, 0, Math.Min(Devices.Count, vDeviceList.Length))
            Return FT_STATUS.FT_OK
        End Function
        '-----------------------------------------------------------------------------------------------------
        Public Function OpenBySerialNumber(ByVal vSerialNumber As String) As FT_STATUS
            vOpen = Devices.Find(Function(vDevice) vDevice.SerialNumber = vSerialNumber)
            vReplies.Clear()
            If vOpen IsNot Nothing Then vOpen.BytesBeforeDrop = -1
            Return If(vOpen Is Nothing, FT_STATUS.FT_DEVICE_NOT_FOUND, FT_STATUS.FT_OK)
        End Function
        Public Function Close() As FT_STATUS
            Dim vStatus As FT_STATUS = OpenStatus()
            vOpen = Nothing
            vReplies.Clear()
            Return vStatus
        End Function
        Private Function OpenStatus() As FT_STATUS
            Return If(vOpen Is Nothing, FT_STATUS.FT_DEVICE_NOT_OPENED, FT_STATUS.FT_OK)
        End Function
        '-----------------------------------------------------------------------------------------------------
        'The line settings only need an open device
        Public Function SetBaudRate(ByVal vBaudRate As Integer) As FT_STATUS
            Return OpenStatus()
        End Function
        Public Function SetDataCharacteristics(ByVal vDataBits As FT_DATA_BITS, ByVal vStopBits As FT_STOP_BITS, ByVal vParity As FT_PARITY) As FT_STATUS
            Return OpenStatus()
        End Function
        Public Function SetFlowControl(ByVal vFlowControl As FT_FLOW_CONTROL, ByVal vXon As Byte, ByVal vXoff As Byte) As FT_STATUS
            Return OpenStatus()
        End Function
        Public Function SetTimeouts(ByVal vReadTimeout As Integer, ByVal vWriteTimeout As Integer) As FT_STATUS
            Return OpenStatus()
        End Function
        '-----------------------------------------------------------------------------------------------------
        Public Function GetRxBytesAvailable(ByRef vAvailableBytes As Integer) As FT_STATUS
            vAvailableBytes = vReplies.Count
            Return OpenStatus()
        End Function
        Public Function Read(ByVal vBuffer() As Byte, ByVal vBytesToRead As Integer, ByRef vBytesRead As UInt32) As FT_STATUS
            vBytesRead = 0
            If vOpen Is Nothing Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
            Do While vBytesRead < vBytesToRead And vReplies.Count > 0
                vBuffer(vBytesRead) = vReplies.Dequeue()
                vBytesRead += 1
            Loop
            Return FT_STATUS.FT_OK
        End Function
        ''' <summary>
        ''' Each write is one frame: 0x1B, command, count MSB, count LSB, payload. The board's reply
        ''' is queued for Read. A frame that is not whole gets no reply.
        ''' </summary>
        Public Function Write(ByVal vData() As Byte, ByVal vBytesToWrite As Integer, ByRef vBytesWritten As UInt32) As FT_STATUS
            Dim vReply As New List(Of Byte)
            Dim vTubeAnswers As Boolean
            Dim vi As Integer
            vBytesWritten = 0
            If vOpen Is Nothing Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
            vBytesWritten = vBytesToWrite
            If vBytesToWrite < 5 OrElse vData(0) <> cCMDSTART Then Return FT_STATUS.FT_OK
            vTubeAnswers = vData(4) = cI2CSlaveAddress And vOpen.DisplayRegisters(cPOWER_RELAY) <> 0
            Select Case vData(1)
                Case cCMDI2C_W
                    'Register pointer, then the data bytes from there on
                    If vBytesToWrite < 6 Then Return FT_STATUS.FT_OK
                    If vTubeAnswers Then
                        vOpen.TubePointer = vData(5)
                        For vi = 6 To vBytesToWrite - 1
                            vOpen.TubeRegisters(vOpen.TubePointer) = vData(vi)
                            vOpen.TubePointer = (vOpen.TubePointer + 1) And &HFF
                        Next
                    End If
                    vReply.Add(If(vTubeAnswers, 1, 0))
                Case cCMDI2C_R
                    'The count is how many bytes to read from the pointer on
                    If vTubeAnswers Then
                        For vi = 1 To vData(2) * 256 + vData(3)
                            vReply.Add(vOpen.TubeRegisters(vOpen.TubePointer))
                            vOpen.TubePointer = (vOpen.TubePointer + 1) And &HFF
                        Next
                    End If
                Case cCMDINT_W
                    If vBytesToWrite < 6 Then Return FT_STATUS.FT_OK
                    vOpen.DisplayRegisters(vData(4)) = vData(5)
                    vReply.Add(vData(4))
                    vReply.Add(vData(5))
                Case cCMDINT_R
                    vReply.Add(vData(4))
                    vReply.Add(vOpen.DisplayRegisters(vData(4)))
                Case Else
                    Return FT_STATUS.FT_OK
            End Select
            'Reply header: 0x1B, the command, big-endian count
            vReply.InsertRange(0, New Byte() {cCMDSTART, vData(1), vReply.Count >> 8, vReply.Count And &HFF})
            For Each vByte As Byte In vReply
                'Once the line drops, no more bytes arrive
                If vOpen.BytesBeforeDrop = 0 Then Exit For
                If vOpen.BytesBeforeDrop > 0 Then vOpen.BytesBeforeDrop -= 1
                vReplies.Enqueue(vByte)
            Next
            Return FT_STATUS.FT_OK
        End Function
    End Class
End Namespace

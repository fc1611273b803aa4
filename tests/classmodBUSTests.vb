' Runs against the stand-in device of stubs/with-device.sh: node 1 on the port in MODBUS_PORT,
' holding register n starting at the value n. All tests share that line, so they stay in this
' one class, which xunit runs one test at a time.
Public Class classmodBUSTests
    Implements IDisposable

    ''' <summary>
    ''' If MODBUS_PORT is unset, this is Nothing, and every Connect below gets no real port name.
    ''' </summary>
    Private ReadOnly Port As String = Environment.GetEnvironmentVariable("MODBUS_PORT")
    ''' <summary>
    ''' xunit builds a fresh instance for each test, so each test starts with its own closed
    ''' classmodBUS.
    ''' </summary>
    Private ReadOnly modBUS As New classmodBUS

    Private Function Connect() As Boolean
        Return modBUS.Connect(Port, classmodBUS.modBUSBaud.baud_9600, classmodBUS.modBUSDataBits.bits_8, classmodBUS.modBUSParity.NONE, classmodBUS.modbusStopBits.bits_1, False)
    End Function

    ''' <summary>
    ''' This runs after every test and frees the shared line for the next one; it also runs after
    ''' tests that never connected or already disconnected.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        modBUS.DisConnect()
    End Sub

    <Fact>
    Public Sub Connect_OpensThePortWithItsSettings()
        ' Every setting differs from the 9600/8/NONE/1 default, so each assert below shows that
        ' its own enum value reached the SerialPort.
        Assert.True(modBUS.Connect(Port, classmodBUS.modBUSBaud.baud_19200, classmodBUS.modBUSDataBits.bits_7, classmodBUS.modBUSParity.EVEN, classmodBUS.modbusStopBits.bits_2, False))
        Assert.Equal(Port & " OPENED OK", modBUS.STATUS)
        Assert.Equal(Port, modBUS.CommPortNum)
        Assert.True(modBUS.MyCommPort.IsOpen)
        Assert.Equal(19200, modBUS.MyCommPort.BaudRate)
        Assert.Equal(7, modBUS.MyCommPort.DataBits)
        Assert.Equal(Parity.Even, modBUS.MyCommPort.Parity)
        Assert.Equal(StopBits.Two, modBUS.MyCommPort.StopBits)
    End Sub

    <Fact>
    Public Sub Connect_LaterCallReopensThePortKeepingItsSettings()
        Assert.True(modBUS.Connect(Port, classmodBUS.modBUSBaud.baud_9600, classmodBUS.modBUSDataBits.bits_8, classmodBUS.modBUSParity.ODD, classmodBUS.modbusStopBits.bits_1, False))
        ' The second call still returns True, yet the asserts below show the port kept the first
        ' call's 9600 baud and ODD parity.
        Assert.True(modBUS.Connect(Port, classmodBUS.modBUSBaud.baud_1200, classmodBUS.modBUSDataBits.bits_8, classmodBUS.modBUSParity.NONE, classmodBUS.modbusStopBits.bits_1, False))
        Assert.True(modBUS.MyCommPort.IsOpen)
        Assert.Equal(9600, modBUS.MyCommPort.BaudRate)
        Assert.Equal(Parity.Odd, modBUS.MyCommPort.Parity)
        ' A successful read at the first settings shows the line still works; register 200 starts
        ' at 200 on the device.
        Assert.True(modBUS.ReadRegister(1, 200, 1, 500))
        Assert.Equal(200, modBUS.modBUSRegisters(200))
    End Sub

    <Fact>
    Public Sub Connect_FailsOnAMissingPortAndSimulateOpensNone()
        Assert.False(modBUS.Connect(Port & "-missing", classmodBUS.modBUSBaud.baud_9600, classmodBUS.modBUSDataBits.bits_8, classmodBUS.modBUSParity.NONE, classmodBUS.modbusStopBits.bits_1, False))
        Assert.Equal("COULD NOT OPEN " & Port & "-missing", modBUS.STATUS)
        ' A failed open leaves CommPortNum at "none" rather than the name that was asked for.
        Assert.Equal("none", modBUS.CommPortNum)

        Dim Simulated As New classmodBUS
        ' With the last argument True, Connect reports success but never opens the port.
        Assert.True(Simulated.Connect(Port, classmodBUS.modBUSBaud.baud_9600, classmodBUS.modBUSDataBits.bits_8, classmodBUS.modBUSParity.NONE, classmodBUS.modbusStopBits.bits_1, True))
        Assert.False(Simulated.MyCommPort.IsOpen)
    End Sub

    <Fact>
    Public Sub DisConnect_ClosesOnceThenReportsClosed()
        Assert.True(Connect())
        Assert.True(modBUS.DisConnect())
        Assert.Equal("COMMPORT CLOSED OK", modBUS.STATUS)
        ' A second close still returns True and only changes STATUS.
        Assert.True(modBUS.DisConnect())
        Assert.Equal("COMMPORT ALREADY CLOSED", modBUS.STATUS)
    End Sub

    <Fact>
    Public Sub ReadRegister_StoresEachValueAtItsRegisterNumber()
        Assert.True(Connect())
        Assert.True(modBUS.ReadRegister(1, 100, 4, 500))
        Assert.Equal("OK", modBUS.STATUS)
        ' Four registers from 100 fill indexes 100 to 103, matching the device's start values.
        Assert.Equal({100, 101, 102, 103}, {modBUS.modBUSRegisters(100), modBUS.modBUSRegisters(101), modBUS.modBUSRegisters(102), modBUS.modBUSRegisters(103)})
        ' Index 0 lies outside the read, so it stays at its default.
        Assert.Equal(0, modBUS.modBUSRegisters(0))
    End Sub

    <Fact>
    Public Sub ReadRegister_FailsWhenTheNodeDoesNotAnswer()
        Assert.True(Connect())
        ' No device answers as node 2, so with a short wait the call returns False and sets STATUS
        ' to "READY (FAILED)".
        Assert.False(modBUS.ReadRegister(2, 40, 3, 3))
        Assert.Equal("READY (FAILED)", modBUS.STATUS)
    End Sub

    <Fact>
    Public Sub WriteRegister_DeviceHoldsTheValue()
        Assert.True(Connect())
        Assert.True(modBUS.WriteRegister(1, 50, 4321))
        Assert.Equal("OK", modBUS.STATUS)
        Assert.True(modBUS.ReadRegister(1, 50, 1, 500))
        Assert.Equal(4321, modBUS.modBUSRegisters(50))
    End Sub

    <Fact>
    Public Sub WriteRegisters_DeviceHoldsTheValues()
        Assert.True(Connect())
        ' 65535 and 0 are the two ends of an unsigned 16-bit register, so both must come back
        ' unchanged.
        Assert.True(modBUS.WriteRegisters(1, 60, 3, New Integer() {600, 65535, 0}))
        Assert.Equal("OK", modBUS.STATUS)
        Assert.True(modBUS.ReadRegister(1, 60, 3, 500))
        Assert.Equal({600, 65535, 0}, {modBUS.modBUSRegisters(60), modBUS.modBUSRegisters(61), modBUS.modBUSRegisters(62)})
    End Sub

    <Fact>
    Public Sub WriteACoil_DeviceEchoesTheRequest()
        Assert.True(Connect())
        Assert.True(modBUS.WriteACoil(1, 6, True))
        Assert.Equal("OK", modBUS.STATUS)
        ' A one-register read leaves a 7-byte reply behind; the 8-byte echo must still be read.
        Assert.True(modBUS.ReadRegister(1, 6, 1, 500))
        Assert.True(modBUS.WriteACoil(1, 6, False))
        Assert.Equal("OK", modBUS.STATUS)
    End Sub

    <Fact>
    Public Sub WriteCoil_AddressOver65535FailsBothWays()
        Assert.True(Connect())
        ' 70000 does not fit in a 16-bit address, and both the direct write and the timed
        ' WriteCOIL are expected to fail with the same STATUS.
        Assert.False(modBUS.WriteACoil(1, 70000, True))
        Assert.Equal("READY (FAILED)", modBUS.STATUS)
        Assert.False(modBUS.WriteCOIL(1, 70000, True, 300))
        Assert.Equal("READY (FAILED)", modBUS.STATUS)
    End Sub

    <Fact>
    Public Sub ReadHOLDINGREGISTERS_TimerStoresTheValues()
        Assert.True(Connect())
        ' True here only shows the request started; STATUS and the values are checked after
        ' Delay(6).
        Assert.True(modBUS.ReadHOLDINGREGISTERS(1, 110, 2, 300))
        modBUS.Delay(6)
        Assert.Equal("OK", modBUS.STATUS)
        Assert.Equal({110, 111}, {modBUS.modBUSRegisters(110), modBUS.modBUSRegisters(111)})
    End Sub

    <Fact>
    Public Sub WriteHOLDINGREGISTER_TimerEndsOk()
        Assert.True(Connect())
        Assert.True(modBUS.WriteHOLDINGREGISTER(1, 70, 7000, 300))
        modBUS.Delay(6)
        Assert.Equal("OK", modBUS.STATUS)
        ' The read-back shows the device holds 7000, not just that STATUS reached "OK".
        Assert.True(modBUS.ReadRegister(1, 70, 1, 500))
        Assert.Equal(7000, modBUS.modBUSRegisters(70))
    End Sub

    <Fact>
    Public Sub WriteMULTIPLEREGISTERS_TimerEndsOk()
        Assert.True(Connect())
        Assert.True(modBUS.WriteMULTIPLEREGISTERS(1, 80, 2, New Integer() {8000, 8001}, 300))
        modBUS.Delay(6)
        Assert.Equal("OK", modBUS.STATUS)
        Assert.True(modBUS.ReadRegister(1, 80, 2, 500))
        Assert.Equal({8000, 8001}, {modBUS.modBUSRegisters(80), modBUS.modBUSRegisters(81)})
    End Sub

    <Fact>
    Public Sub WriteCOIL_TimerEndsOk()
        Assert.True(Connect())
        Assert.True(modBUS.WriteCOIL(1, 6, True, 300))
        modBUS.Delay(6)
        Assert.Equal("OK", modBUS.STATUS)
    End Sub

    <Fact>
    Public Sub CRC16_OfAKnownFrame()
        ' This frame is node 1, function 3, start 0, count 10; the second argument gives how many
        ' leading bytes the CRC covers.
        Assert.Equal(CUShort(&HC5CD), modBUS.CRC16(New Byte() {1, 3, 0, 0, 0, 10}, 6))
    End Sub

    <Fact>
    Public Sub Delay_WaitsItsTenthsOfASecond()
        Assert.True(Connect())
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        modBUS.Delay(5)
        ' Five tenths of a second should take about 500 ms; the 400 to 2000 ms range allows for
        ' timer and scheduling slack.
        Assert.InRange(Watch.ElapsedMilliseconds, 400, 2000)
    End Sub

End Class

''' <summary>
''' The example opens the port at 9600 baud, 8 data bits, no parity and 1 stop bit, then writes
''' registers 20 to 22 and reads them back. It then sets coil 6 and starts a read of registers 30
''' and 31. Every call returns a Boolean, and STATUS holds the outcome of the latest call, so each
''' line prints both together.
''' </summary>
Module Example

    ' Runs each request once against the port named by the first argument and prints the result
    ' with STATUS.
    Sub Main(ByVal args() As String)
        Dim modBUS As New classmodBUS
        Dim Result As Boolean

        ' If no argument is given, args(0) throws before any port is opened; the final False
        ' leaves simulation off.
        Result = modBUS.Connect(args(0), classmodBUS.modBUSBaud.baud_9600, classmodBUS.modBUSDataBits.bits_8, classmodBUS.modBUSParity.NONE, classmodBUS.modbusStopBits.bits_1, False)
        Console.WriteLine("Connect: " & Result & " " & modBUS.STATUS)

        Result = modBUS.WriteRegisters(1, 20, 3, New Integer() {1200, 1201, 1202})
        Console.WriteLine("WriteRegisters 20-22: " & Result & " " & modBUS.STATUS)

        Result = modBUS.ReadRegister(1, 20, 3, 500)
        ' Values land at the index equal to their register number, not from index 0.
        Console.WriteLine("ReadRegister 20-22: " & Result & " " & modBUS.STATUS & " " & modBUS.modBUSRegisters(20) & " " & modBUS.modBUSRegisters(21) & " " & modBUS.modBUSRegisters(22))

        Result = modBUS.WriteACoil(1, 6, True)
        Console.WriteLine("WriteACoil 6: " & Result & " " & modBUS.STATUS)

        Result = modBUS.ReadHOLDINGREGISTERS(1, 30, 2, 300)
        ' This waits six tenths of a second for the read to fill modBUSRegisters before printing,
        ' in the same order the tests use.
        modBUS.Delay(6)
        Console.WriteLine("ReadHOLDINGREGISTERS 30-31: " & Result & " " & modBUS.STATUS & " " & modBUS.modBUSRegisters(30) & " " & modBUS.modBUSRegisters(31))

        Result = modBUS.DisConnect()
        Console.WriteLine("DisConnect: " & Result & " " & modBUS.STATUS)
    End Sub

End Module

' Builds Modbus request frames for reading holding registers, writing one or several registers and
' writing a coil, and exchanges them over one shared SerialPort. Each frame is slave address,
' function code, big-endian fields and a table-driven CRC16. Connect must run first, because it
' configures the port and attaches the tick handlers for DelayTimer and MyTimer. The _inline
' methods send a frame, wait in Delay in 100 ms ticks, then read and check whatever has arrived
' before returning. The other request methods return once the frame is written, and MyTimer_tick
' later checks the reply through MyModbusRequest and the Process functions. Results appear in
' STATUS, register values land in modBUSRegisters, and only one request may be outstanding because
' all requests share Message.
Option Explicit On

Imports System.Windows.Forms
Imports System.IO.Ports
Imports System.Text


Public Class classmodBUS

    ''' <summary>
    ''' One-shot reply timer for the asynchronous request methods; its Tick handler is attached only
    ''' inside Connect, and MyTimer_tick stops it on its first tick.
    ''' </summary>
    Private WithEvents MyTimer As New Timer
    Public MyCommPort As New SerialPort

    Private WaitIn100ms As Integer = 0
    ''' <summary>
    ''' Outgoing frame buffer of 201 bytes shared by every request; it is left holding the last
    ''' request so write replies can be compared against it. Multi-register frames end at index 8 +
    ''' 2 × count, so at most 96 registers fit.
    ''' </summary>
    Public Message(200) As Byte
    ''' <summary>
    ''' Expected read-reply length, 2 × register count + 5 (address, function, byte count, data, two
    ''' CRC bytes); for example, 3 registers give 11.
    ''' </summary>
    Public NumberOfBytes As Integer = 0
    Private DoneInit As Boolean = False
    ''' <summary>
    ''' Replaced by the byte form of each reply that is checked, so its size follows the last reply
    ''' rather than staying at 501.
    ''' </summary>
    Public modBUSBytes(500) As Byte
    ''' <summary>
    ''' Cache of register values indexed by register address, so StartAddress + count - 1 must not
    ''' exceed 500. Every write method zeroes the whole cache through ClearmodBUSSerialIn, while
    ''' reads only overwrite their own range.
    ''' </summary>
    Public modBUSRegisters(500) As Integer
    ''' <summary>
    ''' Lookup table read by CRC16 at an index in 0..255, formed from the running high byte XOR the
    ''' next data byte; it supplies the next low byte.
    ''' </summary>
    Private auchCRCLo() As Byte = {0, &HC0, &HC1, &H1, _
    &HC3, &H3, &H2, &HC2, &HC6, &H6, &H7, &HC7, &H5, _
    &HC5, &HC4, &H4, &HCC, &HC, &HD, &HCD, &HF, &HCF, _
    &HCE, &HE, &HA, &HCA, &HCB, &HB, &HC9, &H9, &H8, _
    &HC8, &HD8, &H18, &H19, &HD9, &H1B, &HDB, &HDA, _
    &H1A, &H1E, &HDE, &HDF, &H1F, &HDD, &H1D, &H1C, _
    &HDC, &H14, &HD4, &HD5, &H15, &HD7, &H17, &H16, _
    &HD6, &HD2, &H12, &H13, &HD3, &H11, &HD1, &HD0, _
    &H10, &HF0, &H30, &H31, &HF1, &H33, &HF3, &HF2, _
    &H32, &H36, &HF6, &HF7, &H37, &HF5, &H35, &H34, _
    &HF4, &H3C, &HFC, &HFD, &H3D, &HFF, &H3F, &H3E, _
    &HFE, &HFA, &H3A, &H3B, &HFB, &H39, &HF9, &HF8, _
    &H38, &H28, &HE8, &HE9, &H29, &HEB, &H2B, &H2A, _
    &HEA, &HEE, &H2E, &H2F, &HEF, &H2D, &HED, &HEC, _
    &H2C, &HE4, &H24, &H25, &HE5, &H27, &HE7, &HE6, _
    &H26, &H22, &HE2, &HE3, &H23, &HE1, &H21, &H20, _
    &HE0, &HA0, &H60, &H61, &HA1, &H63, &HA3, &HA2, _
    &H62, &H66, &HA6, &HA7, &H67, &HA5, &H65, &H64, _
    &HA4, &H6C, &HAC, &HAD, &H6D, &HAF, &H6F, &H6E, _
    &HAE, &HAA, &H6A, &H6B, &HAB, &H69, &HA9, &HA8, _
    &H68, &H78, &HB8, &HB9, &H79, &HBB, &H7B, &H7A, _
    &HBA, &HBE, &H7E, &H7F, &HBF, &H7D, &HBD, &HBC, _
    &H7C, &HB4, &H74, &H75, &HB5, &H77, &HB7, &HB6, _
    &H76, &H72, &HB2, &HB3, &H73, &HB1, &H71, &H70, _
    &HB0, &H50, &H90, &H91, &H51, &H93, &H53, &H52, _
    &H92, &H96, &H56, &H57, &H97, &H55, &H95, &H94, _
    &H54, &H9C, &H5C, &H5D, &H9D, &H5F, &H9F, &H9E, _
    &H5E, &H5A, &H9A, &H9B, &H5B, &H99, &H59, &H58, _
    &H98, &H88, &H48, &H49, &H89, &H4B, &H8B, &H8A, _
    &H4A, &H4E, &H8E, &H8F, &H4F, &H8D, &H4D, &H4C, _
    &H8C, &H44, &H84, &H85, &H45, &H87, &H47, &H46, _
    &H86, &H82, &H42, &H43, &H83, &H41, &H81, &H80, _
    &H40}
    ''' <summary>
    ''' Companion lookup table read by CRC16 at the same index; its entry is XORed with the running
    ''' low byte to give the next high byte.
    ''' </summary>
    Private auchCRCHi() As Byte = { _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H0, &HC1, &H81, &H40, &H1, &HC0, &H80, &H41, _
        &H1, &HC0, &H80, &H41, &H0, &HC1, &H81, &H40}
    ''' <summary>
    ''' Class-level scratch for CRC results, used by ProcessRead and the asynchronous builders;
    ''' ReadHOLDINGREGISTERS_inline declares locals with the same names instead.
    ''' </summary>
    Dim b1, b2 As Byte, crcValue As UInt16
    ''' <summary>
    ''' Set by the first Connect once both Tick handlers are attached; later Connect calls only
    ''' reopen the port under the new name.
    ''' </summary>
    Private TimerInit As Boolean = False

    ''' <summary>
    ''' Countdown in DelayTimer ticks: Delay writes it and DelayTimer_tick decrements it.
    ''' </summary>
    Private Pause As Byte
    Private WithEvents DelayTimer As New Timer
    ''' <summary>
    ''' What MyTimer_tick needs to check a pending reply. ProcessRead uses Address, DataLength and
    ''' StartAddress, while the write branches look only at modBUSCommand.
    ''' </summary>
    Private Structure MyModBUSRequest_
        Dim modBUSCommand As Integer
        Dim expectedRcvLength As Integer
        Dim Address As Byte
        Dim DataLength As Integer
        Dim StartAddress As Integer
        Dim Value As Integer
    End Structure
    Dim MyModbusRequest As New MyModBUSRequest_
    Public CommPortNum As String = ""
    ''' <summary>
    ''' Set to a BUSY text when a request starts and to "OK" or "READY (FAILED)" when it ends; for
    ''' the asynchronous methods it is the only report of the device's answer.
    ''' </summary>
    Public STATUS As String = ""
    Public VERSION As String = "1.3.0"

    Public Event Ready()
    Public Sub DataReady() Handles Me.Ready


    End Sub
    ''' <summary>
    ''' Blocks the caller for about DelayVal × 100 ms. Forms Timer ticks arrive only through the
    ''' message loop, so Application.DoEvents every 200 spins is what lets DelayTimer_tick count
    ''' Pause down. If Connect has not attached that handler, Pause never reaches zero. Because the
    ''' test sits at the loop's end, the body runs once and DelayVal 0 returns at once. DoEvents
    ''' also lets other UI events run during the wait.
    ''' </summary>
    Public Sub Delay(ByVal DelayVal As Byte)

        Dim Count As Integer = 0
        Pause = DelayVal
        DelayTimer.Enabled = True
        Do


            Count = Count + 1
            If Count > 200 Then
                Application.DoEvents()
                Count = 0
            End If

        Loop Until Pause = 0
        DelayTimer.Enabled = False
    End Sub
    ''' <summary>
    ''' Returns True both when the port was already closed and after closing it. Pending input and
    ''' unsent output are discarded rather than flushed, and the port object is disposed.
    ''' </summary>
    Public Function DisConnect() As Boolean
        'PURPOSE CLOSE SPECIFED SERIAL PORT
        Try
            If MyCommPort.IsOpen = False Then
                STATUS = "COMMPORT ALREADY CLOSED"
                Return True
            End If
            MyCommPort.DiscardInBuffer()
            MyCommPort.DiscardOutBuffer()
            MyCommPort.Close()

            MyCommPort.Dispose()


            STATUS = "COMMPORT CLOSED OK"
            Return True
        Catch ex As Exception
            STATUS = "PROBLEM CLOSING COMMPORT"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The reply to code 0x10 is 8 bytes: address, function, start address, register count, then
    ''' its own CRC. Only the first 6 are compared with Message, because Message(6) and Message(7)
    ''' hold the byte count and first data byte rather than a CRC. Any other length fails.
    ''' </summary>
    Private Function ProcessMultiWrite(ByVal Ret As String) As Boolean
        modBUSBytes = Encoding.GetEncoding(1252).GetBytes(Ret)
        Dim ReturnValue As Boolean = True

        If Len(Ret) = 8 Then
            For f = 1 To Len(Ret) - 2
                If Message(f - 1) <> modBUSBytes(f - 1) Then ReturnValue = False

            Next
        Else
            ReturnValue = False 'write fail
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' For codes 5 and 6 the device answers with a copy of the 8-byte request, so all 8 bytes, CRC
    ''' included, must match Message. Message still holds that request because nothing else has
    ''' written to it since it was sent.
    ''' </summary>
    Private Function ProcessWrite(ByVal Ret As String) As Boolean
        modBUSBytes = Encoding.GetEncoding(1252).GetBytes(Ret)
        Dim ReturnValue As Boolean = True
        If Len(Ret) = 8 Then
            For f = 1 To (Len(Ret))
                If Message(f - 1) <> modBUSBytes(f - 1) Then ReturnValue = False

            Next
        Else
            ReturnValue = False 'write fail
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Sends a code 5 frame and returns True as soon as it is written. The device's answer is
    ''' judged later by MyTimer_tick and shown in STATUS. Here WaitmS is used directly as
    ''' milliseconds, unlike the _inline methods. True is encoded as FF 00 and False as 00 00.
    ''' </summary>
    Public Function WriteCOIL(ByVal NodeAddress As Byte, ByVal CoilAddress As Integer, ByVal Value As Boolean, ByVal WaitmS As Integer, Optional ByVal MyPort As SerialPort = Nothing) As Boolean

        STATUS = "BUSY WRITE_COIL (0x05)"
        Try


            ClearMessage()
            Message(0) = NodeAddress 'slave address
            Message(1) = modBUSCode.WRITE_COIL 'function code 

            ' CoilAddress must stay within 0..65535; a larger quotient does not fit a Byte, and
            ' the narrowing throws into the Catch.
            Message(2) = CoilAddress \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
            Message(3) = CoilAddress And &HFF 'CLEARS THE HIGHER BYTE

            If Value = True Then
                Message(4) = &HFF
            Else
                Message(4) = &H0
            End If
            Message(5) = &H0 'always zero 
            ' The CRC covers the 6 body bytes, and the upper half of CRC16's result is placed
            ' first, at index 6.
            crcValue = CRC16(Message, 6)
            Message(6) = CByte(((crcValue And &HFF00&) \ 256))
            Message(7) = CByte((crcValue And &HFF&))


            ClearmodBUSSerialIn()
            ' The second argument is the last index, not a count, so 7 sends all 8 bytes.
            MessageToSerial(Message, 7)

            MyModbusRequest.modBUSCommand = modBUSCode.WRITE_COIL

            'READ RESPONSE SOME TIME LATER (timer)

            MyTimer.Interval = WaitmS
            ' The timer Interval must be positive; zero or a negative value throws into the Catch
            ' after the frame has already gone out.
            MyTimer.Start()

            Return True
        Catch ex As Exception
            STATUS = "READY (FAILED)"
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Makes at most five attempts: retries starts at 1, and the fifth failure takes it to 6. Each
    ''' attempt waits 500 → 5 ticks, about 0.5 s, so a dead device costs roughly 2.5 s.
    ''' </summary>
    Public Function WriteACoil(ByVal Node As Byte, ByVal CoilAddr As Integer, ByVal CoilValue As Boolean) As Boolean

        Dim retries As Byte = 1
        Dim Result As Boolean

        Do
            Result = WriteCOIL_inline(Node, CoilAddr, CoilValue, 500)
            If Result = True Then Exit Do
            retries += 1
        Loop Until retries > 5

        If Result = True Then Return True Else Return False

    End Function

    ''' <summary>
    ''' Blocking form of WriteCOIL. It sends, waits in Delay, then accepts only an 8-byte reply
    ''' identical to the request.
    ''' </summary>
    Public Function WriteCOIL_inline(ByVal NodeAddress As Byte, ByVal CoilAddress As Integer, ByVal Value As Boolean, ByVal WaitmS As Integer, Optional ByVal MyPort As SerialPort = Nothing) As Boolean


        STATUS = "BUSY WRITE_COIL_INLINE (0x05)"
        On Error GoTo Fault
        ClearMessage()
        Message(0) = NodeAddress 'slave address
        Message(1) = modBUSCode.WRITE_COIL 'function code 

        Message(2) = CoilAddress \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
        Message(3) = CoilAddress And &HFF 'CLEARS THE HIGHER BYTE

        If Value = True Then
            Message(4) = &HFF
        Else
            Message(4) = &H0
        End If
        Message(5) = &H0 'always zero 
        Dim CRC As UInt16 = CRC16(Message, 6)
        Message(6) = CByte(((CRC And &HFF00&) \ 256))
        Message(7) = CByte((CRC And &HFF&))

        ClearmodBUSSerialIn()
        MessageToSerial(Message, 7)

        ' Values above 50 are treated as milliseconds and rounded down to 100 ms ticks (500 → 5,
        ' 149 → 1). Values of 50 or less are already ticks, so 30 waits about 3 s.
        If WaitmS > 50 Then
            WaitmS = WaitmS \ 100
        End If

        ' CByte overflows for anything above 25599 ms; that error, like any other, jumps to Fault.
        Delay(CByte(WaitmS))


        Dim Ret As String = ReadSerialBuffer()
        Dim f As Integer

        Dim ReturnValue As Boolean = True
        If Len(Ret) = 8 Then
            modBUSBytes = Encoding.GetEncoding(1252).GetBytes(Ret)
            For f = 1 To (Len(Ret))
                If Message(f - 1) <> modBUSBytes(f - 1) Then ReturnValue = False

            Next
        Else
            ReturnValue = False 'write fail
        End If

        If ReturnValue = False Then
            STATUS = "READY (FAILED)"
        Else
            STATUS = "OK"
        End If
        Return ReturnValue

' Reached through On Error GoTo for any runtime error, such as a Byte overflow or a closed port on
' write; it reports failure without retrying.
Fault:
        STATUS = "READY (FAILED)"
        Return False
    End Function
    ''' <summary>
    ''' At most five attempts, each waiting 800 → 8 ticks, about 0.8 s.
    ''' </summary>
    Public Function WriteRegisters(ByVal Node As Byte, ByVal StartReg As Integer, ByVal NumRegs As Integer, ByVal Value() As Integer) As Boolean

        Dim retries As Byte = 1
        Dim Result As Boolean

        Do
            Result = WriteMULTIPLEREGISTERS_inline(Node, StartReg, NumRegs, Value, 800)
            If Result = True Then Exit Do
            retries += 1
        Loop Until retries > 5


        If Result = True Then Return True Else Return False

    End Function
    ''' <summary>
    ''' Retries the blocking read up to five times. WaitmS follows the same rule as the _inline
    ''' methods: above 50 it is in ms, otherwise in 100 ms ticks.
    ''' </summary>
    Public Function ReadRegister(ByVal Node As Byte, ByVal StartReg As Integer, ByVal NumRegs As Integer, ByVal WaitmS As Integer, Optional ByVal MyPort As SerialPort = Nothing) As Boolean
        Dim retries As Byte = 1
        Dim Result As Boolean
        Do
            Result = ReadHOLDINGREGISTERS_inline(Node, StartReg, NumRegs, WaitmS, MyPort)
            If Result = True Then Exit Do
            retries += 1
        Loop Until retries > 5
        If Result = True Then Return True Else Return False
    End Function
    ''' <summary>
    ''' At most five attempts at a single-register write, each waiting 500 → 5 ticks.
    ''' </summary>
    Public Function WriteRegister(ByVal Node As Byte, ByVal Reg As Integer, ByVal Value As Integer) As Boolean
        Dim retries As Byte = 1
        Dim Result As Boolean
        Do
            Result = WriteHOLDINGREGISTER_inline(Node, Reg, Value, 500)
            If Result = True Then Exit Do
            retries += 1
        Loop Until retries > 5
        If Result = True Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Checks a read reply against NumberOfBytes and the fields saved by ReadHOLDINGREGISTERS, then
    ''' stores each big-endian pair into modBUSRegisters. Any path that does not reach Return True
    ''' ends the function with the default False.
    ''' </summary>
    Private Function ProcessRead(ByVal Ret As String) As Boolean
        Dim retbyte As Integer
        Dim PStart As Integer
        ' Only one extra trailing character is trimmed; a reply two or more characters too long
        ' still fails the length test.
        If Len(Ret) > NumberOfBytes Then
            Ret = Mid(Ret, 1, Len(Ret) - 1)
        End If
        If Len(Ret) = NumberOfBytes Then
            modBUSBytes = Encoding.GetEncoding(1252).GetBytes(Ret)
            ' The CRC is recomputed over everything but the last two bytes, which must equal its
            ' high and low bytes in that order.
            crcValue = CRC16(modBUSBytes, CByte(Len(Ret) - 2))
            b1 = CByte((crcValue And &HFF00&) \ 256)
            b2 = CByte(crcValue And &HFF&)
            If modBUSBytes(Len(Ret) - 2) = b1 And modBUSBytes(Len(Ret) - 1) = b2 Then
            Else
                Return False
            End If
            'READ RESPONSE.. CONVERT TO NUMERICS
            If modBUSBytes(0) = MyModbusRequest.Address And modBUSBytes(1) = modBUSCode.READ And modBUSBytes(2) = (NumberOfBytes - 5) Then
                PStart = 3

                ' For example, with data bytes 01 2C at indices 3 and 4, StartAddress 10 gets 1 ×
                ' 256 + 44 = 300, and each further register reads the next pair.
                For retbyte = 0 To (MyModbusRequest.DataLength - 1)
                    modBUSRegisters(MyModbusRequest.StartAddress + retbyte) = modBUSBytes(PStart) * 256 + modBUSBytes(PStart + 1)
                    PStart += 2
                Next
                Return True
            End If

        End If
    End Function

    ''' <summary>
    ''' Runs once per request because the timer is stopped first. Whatever has arrived when WaitmS
    ''' has passed is taken as the whole reply. Codes 5 and 6 are both answered with an echo of
    ''' the request.
    ''' </summary>
    Private Sub MyTimer_tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ReturnValue As Boolean = False
        Dim Ret As String
        MyTimer.Enabled = False
        MyTimer.Stop()
        ' The buffer is read only now, so bytes arriving after the interval are left over until
        ' the next MessageToSerial discards them. A command code outside these cases leaves
        ' ReturnValue False.
        Select Case MyModbusRequest.modBUSCommand

            Case modBUSCode.READ 'read
                Ret = ReadSerialBuffer()

                ReturnValue = ProcessRead(Ret)
            Case modBUSCode.WRITE_COIL, modBUSCode.WRITE 'write coil, write
                Ret = ReadSerialBuffer()
                ReturnValue = ProcessWrite(Ret)

            Case modBUSCode.WRITE_MULTI 'write multi

                Ret = ReadSerialBuffer()

                ReturnValue = ProcessMultiWrite(Ret)

        End Select
        If ReturnValue = True Then
            STATUS = "OK"
        Else
            STATUS = "READY (FAILED)"
        End If
    End Sub
    ''' <summary>
    ''' Returns whatever the port has buffered, decoded with the port Encoding (code page 1252 after
    ''' Connect, one character per byte). Any exception, such as a closed port, yields "", which
    ''' every caller treats as a failed length check.
    ''' </summary>
    Public Function ReadSerialBuffer() As String
        Try


            ReadSerialBuffer = MyCommPort.ReadExisting()
        Catch ex As Exception
            ReadSerialBuffer = ""
        End Try
    End Function
    ''' <summary>
    ''' Reopens the port under a new name and keeps the baud, parity and other settings from the
    ''' earlier Connect.
    ''' </summary>
    Private Function InitCommPort(ByVal ComNum As String) As Boolean
        'PURPOSE - INITIALIZE SPECIFIED COMM PORT
        'INPUT    COM PORT NAME (COM1) ETC
        'RETURNS  TRUE OK FALSE FAIL


        Try
            If MyCommPort.IsOpen = True Then
                MyCommPort.Close()
            End If
            MyCommPort.PortName = ComNum
            CommPortNum = ComNum
            If MyCommPort.IsOpen = False Then
                MyCommPort.Open()
            End If
            Return True 'success  
        Catch ex As Exception
            Return False 'fail to open com port
        End Try
    End Function

    ''' <summary>
    ''' Stops at zero, so the Byte countdown never goes below zero and Delay's exit test stays
    ''' reachable.
    ''' </summary>
    Private Sub DelayTimer_tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Pause > 0 Then Pause -= 1
    End Sub

    ''' <summary>
    ''' Simulate True returns before anything is set up, so neither timer handler is attached and
    ''' later Delay calls will not end. Only the first real call applies the serial settings; later
    ''' calls go to InitCommPort, which just closes and reopens under CommNumber.
    ''' </summary>
    Public Function Connect(ByVal CommNumber As String, ByVal Baud As modBUSBaud, ByVal DataBits As modBUSDataBits, ByVal Parity As modBUSParity, ByVal StopBits As modbusStopBits, ByVal Simulate As Boolean, Optional ByVal ThePort As SerialPort = Nothing) As Boolean

        ' This switches off Windows Forms cross-thread checking for the whole process, not just
        ' this class.
        Control.CheckForIllegalCrossThreadCalls = False
        'PURPOSE CONNECT TO THE SER PORT
        'INPUTS: COMM NUMBER (COM4 ETC), BAUD, DATABITS, PARITY, STOPBITS
        'RETURNS TRUE OR FALSE BASED UPON COMM PORT INIT 

        If Simulate = True Then Return True

        'INIT LOCAL TIMER
        If TimerInit = False Then
            AddHandler MyTimer.Tick, AddressOf MyTimer_tick
            TimerInit = True
            DelayTimer.Interval = 100 '1/10 SECOND RESOLUTION
            DelayTimer.Enabled = False
            AddHandler DelayTimer.Tick, AddressOf DelayTimer_tick
        Else
            Return InitCommPort(CommNumber)
        End If


        'YES, WE BELIEVE THAT PORT IS NOT INITIALIZED PROPERLY, CLOSE IT THEN OPEN IT
        If MyCommPort.IsOpen = True Then
            DisConnect()
        End If

        'LOAD COMM SETTINGS

        MyCommPort.PortName = CommNumber
        ' Explicit mapping is needed because these enum values do not line up with
        ' System.IO.Ports: modBUSParity.EVEN is 1, where Parity 1 means Odd. A value outside the
        ' three cases leaves the parity unchanged.
        Select Case Parity

            Case modBUSParity.NONE
                MyCommPort.Parity = System.IO.Ports.Parity.None
            Case modBUSParity.EVEN
                MyCommPort.Parity = System.IO.Ports.Parity.Even
            Case modBUSParity.ODD
                MyCommPort.Parity = System.IO.Ports.Parity.Odd

        End Select
        ' The baud enum values are the rates themselves, and modBUSDataBits values are the bit
        ' counts, so both are assigned directly.
        MyCommPort.BaudRate = Baud
        ' Mapped explicitly because modbusStopBits bits_1_point_5 is 2, which would read as
        ' StopBits.Two if cast.
        Select Case StopBits
            Case modbusStopBits.bits_1
                MyCommPort.StopBits = System.IO.Ports.StopBits.One
            Case modbusStopBits.bits_1_point_5
                MyCommPort.StopBits = System.IO.Ports.StopBits.OnePointFive
            Case modbusStopBits.bits_2
                MyCommPort.StopBits = System.IO.Ports.StopBits.Two
        End Select

        MyCommPort.DataBits = DataBits

        Try
            MyCommPort.Encoding = System.Text.Encoding.GetEncoding(1252) 'changes from default utf 8
            MyCommPort.ReadBufferSize = 2000
            ' With no timeout ReadExisting would wait for a first byte; 0 makes a missing reply read
            ' as "".
            MyCommPort.ReadTimeout = 0
            MyCommPort.Open()

            ' Clears anything the driver held from before the open, so the first reply read cannot
            ' include stale bytes.
            MyCommPort.DiscardInBuffer()
            MyCommPort.DiscardOutBuffer()

            MyCommPort.DtrEnable = True
            MyCommPort.RtsEnable = True

            STATUS = CommNumber + " OPENED OK"
            CommPortNum = CommNumber
            Return True 'success
        Catch ex As Exception
            STATUS = "COULD NOT OPEN " + CommNumber
            ' "none" marks a failed open; STATUS carries the port name that could not be opened.
            CommPortNum = "none"
            Return False 'fail
        End Try
    End Function
    ''' <summary>
    ''' Table-driven CRC over the first DataLen bytes of Data, starting with both halves at FF. For
    ''' each byte, the index is high XOR byte, the new high is low XOR auchCRCHi(index), and the new
    ''' low is auchCRCLo(index). Callers transmit the upper half of the result first.
    ''' </summary>
    Public Function CRC16(ByVal Data() As Byte, ByVal DataLen As Byte) As UInt16
        Dim uchCRCHi As Byte, uchCRCLo As Byte, uIndex As Byte
        uchCRCHi = &HFF
        uchCRCLo = &HFF

        Dim puchMsg As Integer = 0 'array starts at zero
        ' DataLen is a Byte, so at most 255 bytes can be covered, and Data must hold at least
        ' DataLen bytes.
        Do While (DataLen > 0)
            uIndex = uchCRCHi Xor Data(puchMsg)
            uchCRCHi = uchCRCLo Xor auchCRCHi(uIndex)
            uchCRCLo = auchCRCLo(uIndex)
            DataLen -= 1
            puchMsg += 1
        Loop
        Return CUShort(uchCRCHi * 256 Or uchCRCLo)
    End Function
    ''' <summary>
    ''' Zeroes the whole 201-byte buffer before each request, so nothing from a longer earlier frame
    ''' remains beyond the new one.
    ''' </summary>
    Private Sub ClearMessage()
        For Count = 0 To UBound(Message)
            Message(Count) = 0
        Next
    End Sub
    ''' <summary>
    ''' Sends a code 0x10 frame for NumRegs values and returns once it is written; MyTimer_tick
    ''' later judges the 8-byte reply through ProcessMultiWrite. WaitmS is used directly as
    ''' milliseconds.
    ''' </summary>
    Public Function WriteMULTIPLEREGISTERS(ByVal NodeAddress As Byte, ByVal StartAddress As Integer, ByVal NumRegs As Integer, ByVal Values() As Integer, ByVal WaitmS As Integer, Optional ByVal MyPort As SerialPort = Nothing) As Boolean

        STATUS = "BUSY WRITE_HOLDING_REGISTERS (0x0F)"
        Try

            ClearMessage()
            Message(0) = NodeAddress 'slave address
            Message(1) = modBUSCode.WRITE_MULTI 'function code 

            Message(2) = StartAddress \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
            Message(3) = StartAddress And &HFF 'CLEARS THE HIGHER BYTE

            Message(4) = NumRegs \ 256 'HI BYTE OF NUM REGS
            Message(5) = NumRegs And &HFF 'LOW BYTE OF NUM REGS

            ' The byte count is two per register: 3 registers give 6, and a frame of 9 + 2 × 3 =
            ' 15 bytes.
            Message(6) = NumRegs * 2 'BYTE COUNT
            Dim MsgOff As Integer = 1
            For Q = 1 To NumRegs

                ' Each value must be within 0..65535, or CByte throws into the Catch; the high
                ' byte is placed first.
                Message(6 + MsgOff) = CByte(Values(Q - 1) \ 256)
                Message(7 + MsgOff) = CByte(Values(Q - 1) And &HFF)
                MsgOff += 2

            Next
            ' The CRC covers 7 + 2N bytes; for N = 3 that is 13, and the CRC goes to indices 13
            ' and 14.
            crcValue = CRC16(Message, CByte(7 + NumRegs * 2))
            Message(7 + NumRegs * 2) = CByte(((crcValue And &HFF00&) \ 256))
            Message(8 + NumRegs * 2) = CByte((crcValue And &HFF&))


            ClearmodBUSSerialIn()
            ' 8 + 2N is the last index, so the whole 9 + 2N-byte frame is sent.
            MessageToSerial(Message, CByte(8 + NumRegs * 2))

            MyModbusRequest.modBUSCommand = modBUSCode.WRITE_MULTI

            'READ RESPONSE SOME TIME LATER (timer)

            MyTimer.Interval = WaitmS
            MyTimer.Start()

            Return True

        Catch ex As Exception
            STATUS = "READY (FAILED)"
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Blocking read of DataLength holding registers. It sends code 3, waits, then validates
    ''' length, CRC, address, function and byte count before filling modBUSRegisters from
    ''' StartAddress. It fails on any mismatch, and a reply that arrives later than the wait is not
    ''' seen.
    ''' </summary>
    Public Function ReadHOLDINGREGISTERS_inline(ByVal NodeAddress As Byte, ByVal StartAddress As Integer, ByVal DataLength As Integer, ByVal WaitmS As Integer, Optional ByVal MyPort As SerialPort = Nothing) As Boolean
        STATUS = "BUSY READ_HOLDING_REGISTERS_INLINE (0x03)"
        Dim b1, b2 As Byte, crcValue As UInt16, ReceiveCounter As Integer
        Dim ReturnValue As Boolean = False
        On Error GoTo Fault


        ClearMessage()
        Message(0) = NodeAddress 'slave address
        Message(1) = modBUSCode.READ 'function code 
        Message(2) = StartAddress \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
        Message(3) = StartAddress And &HFF 'CLEARS THE HIGHER BYTE
        Message(4) = DataLength \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
        Message(5) = DataLength And &HFF 'CLEARS THE HIGHER BYTE
        crcValue = CRC16(Message, 6)
        Message(6) = CByte((crcValue And &HFF00&) \ 256)
        Message(7) = CByte(crcValue And &HFF&)

        ' For example, 4 registers give 4 × 2 + 5 = 13 expected bytes.
        NumberOfBytes = DataLength * 2
        NumberOfBytes += 5


        ' Unlike the writes, ClearmodBUSSerialIn is not called, so cached values outside the read
        ' range survive; stale input is still dropped inside MessageToSerial.
        MessageToSerial(Message, 7)

        If WaitmS > 50 Then
            WaitmS = WaitmS \ 100
        End If

        Delay(CByte(WaitmS))

        'READ RESPONSE.. CONVERT TO NUMERICS
        Dim Ret As String = ReadSerialBuffer()
        If Len(Ret) > NumberOfBytes Then
            Ret = Mid(Ret, 1, Len(Ret) - 1)
        End If
        If Len(Ret) = NumberOfBytes Then
            modBUSBytes = Encoding.GetEncoding(1252).GetBytes(Ret)
            crcValue = CRC16(modBUSBytes, CByte(Len(Ret) - 2))
            b1 = CByte((crcValue And &HFF00&) \ 256)
            b2 = CByte(crcValue And &HFF&)
            If modBUSBytes(Len(Ret) - 2) = b1 And modBUSBytes(Len(Ret) - 1) = b2 Then
            Else
                STATUS = "READY (FAILED)"
                Return False 'bad crc
            End If

            ' The byte count at index 2 must equal 2 × DataLength, so a reply for a different
            ' register count is rejected even when its CRC is good.
            If modBUSBytes(0) = NodeAddress And modBUSBytes(1) = modBUSCode.READ And modBUSBytes(2) = (NumberOfBytes - 5) Then
                Dim StartMB As Integer = 3

                For ReceiveCounter = 0 To (DataLength - 1)
                    modBUSRegisters(StartAddress + ReceiveCounter) = modBUSBytes(StartMB) * 256 + modBUSBytes(StartMB + 1)
                    StartMB += 2
                Next
                ReturnValue = True
            End If
        End If
        If ReturnValue = False Then
            STATUS = "READY (FAILED)"
        Else
            STATUS = "OK"
        End If
        Return ReturnValue
Fault:
        STATUS = "READY (FAILED)"
        Return False
    End Function
    ''' <summary>
    ''' Blocking multi-register write. It sends, waits, then requires an 8-byte reply whose first 6
    ''' bytes match the request, for the same reason as ProcessMultiWrite. NumRegs must be 96 or
    ''' fewer, and values must be within 0..65535.
    ''' </summary>
    Public Function WriteMULTIPLEREGISTERS_inline(ByVal NodeAddress As Byte, ByVal StartAddress As Integer, ByVal NumRegs As Integer, ByVal Values() As Integer, ByVal WaitmS As Integer, Optional ByVal MyPort As SerialPort = Nothing) As Boolean
        STATUS = "BUSY WRITE_HOLDING_REGISTERS_INLINE (0x0F)"
        Dim f As Integer

        Dim ReturnValue As Boolean = False
        On Error GoTo Fault

        ClearMessage()
        Message(0) = NodeAddress 'slave address
        Message(1) = modBUSCode.WRITE_MULTI 'function code 

        Message(2) = StartAddress \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
        Message(3) = StartAddress And &HFF 'CLEARS THE HIGHER BYTE

        Message(4) = NumRegs \ 256 'HI BYTE OF NUM REGS
        Message(5) = NumRegs And &HFF 'LOW BYTE OF NUM REGS

        Message(6) = NumRegs * 2 'BYTE COUNT
        Dim MsgOff As Integer = 1
        For f = 1 To NumRegs

            Message(6 + MsgOff) = CByte(Values(f - 1) \ 256)
            Message(7 + MsgOff) = CByte(Values(f - 1) And &HFF)
            MsgOff += 2

        Next
        Dim CRC As UInt16 = CRC16(Message, CByte(7 + NumRegs * 2))
        Message(7 + NumRegs * 2) = CByte(((CRC And &HFF00&) \ 256))
        Message(8 + NumRegs * 2) = CByte((CRC And &HFF&))


        ClearmodBUSSerialIn()
        MessageToSerial(Message, CByte(8 + NumRegs * 2))


        If WaitmS > 50 Then
            WaitmS = WaitmS \ 100
        End If

        Delay(CByte(WaitmS))


        Dim Ret As String = ReadSerialBuffer()

        ReturnValue = True

        ' Only address, function, start and count are compared, because the reply's CRC is not the
        ' same as the bytes at Message(6) and Message(7).
        If Len(Ret) = 8 Then
            modBUSBytes = Encoding.GetEncoding(1252).GetBytes(Ret)
            For f = 1 To (Len(Ret) - 2)
                If Message(f - 1) <> modBUSBytes(f - 1) Then ReturnValue = False

            Next
        Else
            ReturnValue = False 'write fail
        End If
        If ReturnValue = False Then
            STATUS = "READY (FAILED)"
        Else
            STATUS = "OK"
        End If
        Return ReturnValue

Fault:
        STATUS = "READY (FAILED)"
        Return False
    End Function
    ''' <summary>
    ''' Blocking single-register write with function code 6. The expected reply is the request
    ''' echoed back, and Value must be within 0..65535 to fit two bytes.
    ''' </summary>
    Public Function WriteHOLDINGREGISTER_inline(ByVal NodeAddress As Byte, ByVal Address As Integer, ByVal Value As Integer, ByVal WaitmS As Integer, Optional ByVal MyPort As SerialPort = Nothing) As Boolean
        STATUS = "BUSY WRITE_HOLDING_REGISTER_INLINE (0x06)"
        Dim f As Integer

        Dim ReturnValue As Boolean = False
        Dim Ret As String
        On Error GoTo Fault
        ClearMessage()
        Message(0) = NodeAddress 'slave address
        Message(1) = modBUSCode.WRITE 'function code  (WRITE SINGLE VALUE)

        Message(2) = Address \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
        Message(3) = Address And &HFF 'CLEARS THE HIGHER BYTE

        Message(4) = Value \ 256 'HI BYTE OF VALUE
        Message(5) = Value And &HFF 'LOW BYTE OF VALUE
        Dim CRC As UInt16 = CRC16(Message, 6)
        Message(6) = CByte((CRC And &HFF00&) \ 256)
        Message(7) = CByte(CRC And &HFF&)

        ClearmodBUSSerialIn()
        MessageToSerial(Message, 7)
        If WaitmS > 50 Then
            WaitmS = WaitmS \ 100
        End If

        Delay(CByte(WaitmS))

        Ret = ReadSerialBuffer()


        ReturnValue = True

        ' Accepts 8 or 9 characters and compares the first Length − 1 bytes. For 8 this skips the
        ' last CRC byte; for 9 it compares all 8 echoed bytes and ignores the extra one.
        If Ret.Length = 8 Or Ret.Length = 9 Then
            modBUSBytes = Encoding.GetEncoding(1252).GetBytes(Ret)
            For f = 1 To (Ret.Length - 1)
                If Message(f - 1) <> modBUSBytes(f - 1) Then ReturnValue = False

            Next
        Else
            ReturnValue = False 'write fail
        End If

        If ReturnValue = False Then
            STATUS = "READY (FAILED)"
        Else
            STATUS = "OK"
        End If
        Return ReturnValue

Fault:
        STATUS = "READY (FAILED)"
        Return False
    End Function
    ''' <summary>
    ''' Asynchronous code 6 write: it returns after sending, and MyTimer_tick later compares the
    ''' 8-byte echo through ProcessWrite.
    ''' </summary>
    Public Function WriteHOLDINGREGISTER(ByVal NodeAddress As Byte, ByVal Address As Integer, ByVal Value As Integer, ByVal WaitmS As Integer, Optional ByVal MyPort As SerialPort = Nothing) As Boolean
        STATUS = "BUSY WRITE_HOLDING_REGISTER (0x06)"
        Try

            ClearMessage()
            Message(0) = NodeAddress 'slave address
            Message(1) = modBUSCode.WRITE 'function code  (WRITE SINGLE VALUE)

            Message(2) = Address \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
            Message(3) = Address And &HFF 'CLEARS THE HIGHER BYTE

            Message(4) = Value \ 256 'HI BYTE OF VALUE
            Message(5) = Value And &HFF 'LOW BYTE OF VALUE
            crcValue = CRC16(Message, 6)
            Message(6) = CByte(((crcValue And &HFF00&) \ 256))
            Message(7) = CByte((crcValue And &HFF&))


            ClearmodBUSSerialIn()
            MessageToSerial(Message, 7)

            MyModbusRequest.modBUSCommand = modBUSCode.WRITE
            MyModbusRequest.expectedRcvLength = NumberOfBytes
            MyModbusRequest.Address = NodeAddress

            'READ RESPONSE SOME TIME LATER (timer)

            MyTimer.Interval = WaitmS
            MyTimer.Start()

            Return True
        Catch ex As Exception
            STATUS = "READY (FAILED)"
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Asynchronous read. It records the request in MyModbusRequest and NumberOfBytes so that,
    ''' after WaitmS ms, MyTimer_tick can validate the reply through ProcessRead.
    ''' </summary>
    Public Function ReadHOLDINGREGISTERS(ByVal NodeAddress As Byte, ByVal StartAddress As Integer, ByVal DataLength As Integer, ByVal WaitmS As Integer, Optional ByVal MyPort As SerialPort = Nothing) As Boolean
        STATUS = "BUSY READ_HOLDING_REGISTERS (0x03)"
        Try
            ClearMessage()
            Message(0) = NodeAddress 'slave address
            Message(1) = modBUSCode.READ 'function code 
            Message(2) = StartAddress \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
            Message(3) = StartAddress And &HFF 'CLEARS THE HIGHER BYTE

            Message(4) = DataLength \ 256 'SHIFTS THE CONTENTS TO LOWER BYTE
            Message(5) = DataLength And &HFF 'CLEARS THE HIGHER BYTE
            crcValue = CRC16(Message, 6)
            Message(6) = CByte(((crcValue And &HFF00&) \ 256))
            Message(7) = CByte((crcValue And &HFF&))

            NumberOfBytes = DataLength * 2
            NumberOfBytes += 5


            MessageToSerial(Message, 7)

            ' Must be filled before the timer starts, because ProcessRead checks the reply and
            ' places the values using only these fields.
            MyModbusRequest.modBUSCommand = modBUSCode.READ
            MyModbusRequest.expectedRcvLength = NumberOfBytes
            MyModbusRequest.Address = NodeAddress
            MyModbusRequest.DataLength = DataLength
            MyModbusRequest.StartAddress = StartAddress

            'READ RESPONSE SOME TIME LATER (timer)

            MyTimer.Interval = WaitmS
            MyTimer.Start()

            Return True

        Catch ex As Exception
            STATUS = "READY (FAILED)"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Zeroes the current reply bytes and the whole register cache; it is called by every write
    ''' before sending.
    ''' </summary>
    Public Sub ClearmodBUSSerialIn()
        Dim Count As Integer
        For Count = 0 To UBound(modBUSBytes)
            modBUSBytes(Count) = 0
        Next
        For Count = 0 To UBound(modBUSRegisters)
            modBUSRegisters(Count) = 0
        Next
    End Sub
    ''' <summary>
    ''' Discards both port buffers, so a late reply from an earlier request is not mistaken for this
    ''' one's. It then sends TheMessage(0..DataLen), which is DataLen + 1 bytes.
    ''' </summary>
    Public Sub MessageToSerial(ByVal TheMessage() As Byte, ByVal DataLen As Byte)
        MyCommPort.DiscardInBuffer()
        MyCommPort.DiscardOutBuffer()
        MyCommPort.Write(TheMessage, 0, DataLen + 1)

    End Sub
    Public Enum modBUSBaud As Integer
        baud_1200 = 1200
        baud_2400 = 2400
        baud_4800 = 4800
        baud_9600 = 9600
        baud_14400 = 14400
        baud_19200 = 19200
        baud_38400 = 38400
        baud_57600 = 57600
        baud_115200 = 115200
    End Enum
    Public Enum modBUSDataBits As Integer
        bits_7 = 7
        bits_8 = 8
    End Enum
    Public Enum modBUSParity As Integer
        NONE = 0
        EVEN = 1
        ODD = 2
    End Enum
    ''' <summary>
    ''' These are this class's own numbers, not System.IO.Ports.StopBits values; Connect translates
    ''' them.
    ''' </summary>
    Public Enum modbusStopBits As Integer
        bits_1 = 1
        bits_1_point_5 = 2
        bits_2 = 3
    End Enum
    ''' <summary>
    ''' Function codes placed in byte 1 of each request and expected back in byte 1 of each reply.
    ''' </summary>
    Public Enum modBUSCode As Integer
        READ = &H3
        WRITE = &H6
        WRITE_MULTI = &H10
        WRITE_COIL = &H5
    End Enum

End Class

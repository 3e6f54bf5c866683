' Writes a value to a device on the shared 1-Wire adapter in two transactions. The first writes
' 0Ch to the control register and sends the release code; the second resets the bus, writes the
' low byte of the value and releases again. Each step reads back the device's reply. An absent
' device or a wrong control echo stops the routine after logging, while other mismatches are only
' logged.
Option Strict Off
Option Explicit On


Namespace xapmcs1Wire
Module DS2890

    Public Sub DS2890Write(ByVal address As String, ByVal iValue As Integer)

        Dim pot As Integer
        Dim value As Byte
        Dim oneWire_conx As com.dalsemi.onewire.adapter.DSPortAdapter

        ' Any runtime error, including the byte conversions below, goes to ErrHandler, which logs
        ' the routine name and the error.
        On Error GoTo ErrHandler
        oneWire_conx = Common.adapter
        oneWire_conx.reset()

        If oneWire_conx.isPresent(address) Then

            ' Send Write Command to Control Register
            oneWire_conx.select(address)
            PutByte(&H55)
            PutByte(&HC)

            value = CByte(oneWire_conx.getByte())
            If value <> &HC Then Common.hsWritelog("xapmcs1Wire", "DS2890Write Control Register not 0CH, but is " & value) : Exit Sub

            ' Send Command to Release Control Register
            PutByte(&H96)

            value = CByte(oneWire_conx.getByte())
            If value <> 0 Then Common.hsWritelog("xapmcs1Wire", "DS2890Write Release Code to Control Register not accepted, return status is " & value)

            ' A reset and a fresh select start the second transaction; the device must answer
            ' presence again, or the routine logs and stops.
            oneWire_conx.reset()
            If Not oneWire_conx.isPresent(address) Then Common.hsWritelog("xapmcs1Wire", "DS2890Write " & address & " not present to Read Register after control setup") : Exit Sub

            ' Send Command to Write Register
            oneWire_conx.select(address)
            PutByte(&HF)

            ' Only the low byte is sent: 300 Mod 256 = 44. A negative value stays negative (-1 Mod
            ' 256 = -1), so CByte fails and ErrHandler logs it.
            pot = iValue Mod 256
            value = CByte(pot)
            PutByte(value)

            value = CByte(oneWire_conx.getByte)
            If value <> pot Then Common.hsWritelog("xapmcs1Wire", "Wiper Position returns " & value & " rather than " & pot)

            ' Send Command to Release Register
            PutByte(&H96)
            oneWire_conx.reset()
        Else
            Common.hsWritelog("xapmcs1Wire", "DS2890Write " & address & " not present to Write Register")
        End If

        oneWire_conx = Nothing
        Exit Sub

ErrHandler:
        Common.hsWritelog("xapmcs1Wire", "DS2890Write " & address & " " & Err.Description)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Writes through Common.adapter, the same adapter DS2890Write reads from via oneWire_conx.
    ''' </summary>
    Private Sub PutByte(ByVal b As Byte)

        Common.adapter.putByte(b)


    End Sub
End Module
End Namespace

' Drives a hub device on a 1-Wire adapter by selecting it by ID and writing one-byte commands,
' reading back a byte when the command returns one. Every bus exchange made by the public members
' runs in an exclusive adapter session, logs exceptions rather than throwing them, and ends the
' session in Finally. A device that does not answer select gets nothing sent and yields the
' default result of 0. Channel changes send a four-bit channel mask plus an on flag.
' Single-channel mode is changed by reading the config byte, setting one bit and writing it back.
Option Strict Off
Option Explicit On


Namespace xapmcs1Wire
Module HBHub4

  Private address As String
  Private iDiscreteOutput As Byte
  ''' <summary>
  ''' getVersion fills this from two consecutive reply bytes, low first; both stay 0 if the device
  ''' does not answer select.
  ''' </summary>
  Public Class Version
    Public lowVersion As SByte = 0
    Public highVersion As SByte = 0
  End Class

  'device types
  Const UVI_TYPE As Byte = &H1
  Const MOISTURE_METER_TYPE As Byte = &H2
  Const MOISTURE_METER_DATALOGGER_TYPE As Byte = &H3
  Const SNIFFER_TYPE As Byte = &H4

  Const HUB_TYPE As Byte = &H5

  ' standard commands
  Const GET_VERSION As Byte = &H11
  Const GET_TYPE As Byte = &H12

  Const SET_CONFIG As Byte = &H60
  Const GET_CONFIG As Byte = &H61


  ''' <summary>
  ''' Maps a zero-based channel index to its bit: index 2 gives &amp;H4. An index outside 0 to 3
  ''' throws in SetChannel before any bus access.
  ''' </summary>
  Public arrChannelBit() As Integer = {CHANNEL_1, CHANNEL_2, CHANNEL_3, CHANNEL_4}
  Const CHANNEL_1 As Integer = &H1
  Const CHANNEL_2 As Integer = &H2
  Const CHANNEL_3 As Integer = &H4
  Const CHANNEL_4 As Integer = &H8
  ''' <summary>
  ''' ORed into the mask to switch channels on: channel index 2 is sent as &amp;H4 Or &amp;H10 =
  ''' &amp;H14. ClearAllChannels sends &amp;HF without it.
  ''' </summary>
  Const CHANNEL_ON_FLAG As Integer = &H10
  Const ALL_CHANNELS As Integer = CHANNEL_1 Or CHANNEL_2 Or CHANNEL_3 Or CHANNEL_4
  ''' <summary>
  ''' A bit of the config byte, not of the channel mask.
  ''' </summary>
  Const SINGLE_CHANNEL_FLAG As Integer = &H2

  Const SET_CHANNELS As Byte = &H21

  Const GET_ACTIVE_CHANNELS As Byte = &H22
  Const GET_SHORTED_CHANNELS As Byte = &H23

  Const bMapDescenders As Boolean = True

  Public Sub SetSingleChannelMode(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String)
    enableSingleChannel(Adapter, sDeviceID, True)
  End Sub

  Public Sub SetChannel(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String, ByVal iChannel As Integer)
    setChannels(Adapter, sDeviceID, True, arrChannelBit(iChannel))
  End Sub

  Public Sub ClearAllChannels(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String)
    setChannels(Adapter, sDeviceID, False, ALL_CHANNELS)
  End Sub

  Private Sub setChannels(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String, ByVal pOn As Boolean, ByVal pChannels As Integer)

    Try

        ' Blocking request for sole use of the adapter; the Finally releases it whether or not the
        ' exchange succeeded.
        Adapter.beginExclusive(True)
        If (pOn = True) Then
            pChannels = pChannels Or CHANNEL_ON_FLAG
        End If

        ' If select fails, nothing is sent and nothing is logged.
        If (Adapter.select(sDeviceID)) Then
            Adapter.putByte(SET_CHANNELS)
            Adapter.putByte(pChannels)
        End If
    Catch ex As Exception
      hsWritelog("xapmcs1Wire", "HBHub4 SetChannels " & ex.Message)
    Finally
      Adapter.endExclusive()

    End Try

  End Sub

  Public ReadOnly Property InSingleChannelMode(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDevice As String) As Boolean
    Get
      ' GetConfig And &H2 is 0 or 2, which converts to False or True; a failed read returns 0 and
      ' so counts as not single-channel.
      Return GetConfig(Adapter, sDevice) And SINGLE_CHANNEL_FLAG
    End Get
  End Property

  Public ReadOnly Property ActiveChannel(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String) As Integer
    Get

      Dim choice As Integer = 0

      Try

          Adapter.beginExclusive(True)

          If (Adapter.select(sDeviceID)) Then

              Adapter.putByte(GET_ACTIVE_CHANNELS)
              choice = Adapter.getByte()
          End If
      Catch ex As Exception
        hsWritelog("xapmcs1Wire", "HBHub4 ActiveChannel " & ex.Message)
      Finally
        Adapter.endExclusive()

        ' Runs in Finally, so it also runs after a logged failure. The lowest set bit among the
        ' low four becomes a 1-based number: &H4 gives 3, returned as 2. If none of those bits is
        ' set, the reply is kept as it is, so a reply of 0 returns -1.
        Dim bit As Integer = 1
        Dim cnt As Integer = 1
        Dim cntUB As Integer = 4

        Do
          If Not ((choice And bit) = 0) Then
            choice = cnt
            Exit Do
          End If
          bit += bit
          cnt += 1
        Loop Until cnt > cntUB

      End Try

      Return choice - 1 'return channel indexed to zero 

    End Get
  End Property

  Public ReadOnly Property ShortedChannels(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String) As Integer
    Get

      Dim choice As Integer = 0

      Try

        Adapter.beginExclusive(True)

        If (Adapter.select(sDeviceID)) Then
          Adapter.putByte(GET_SHORTED_CHANNELS)
          choice = Adapter.getByte()
        End If

      Catch ex As Exception
        hsWritelog("xapmcs1Wire", "HBHub4 ShortedChannels " & ex.Message)
      Finally
        Adapter.endExclusive()

      End Try

      ' The raw reply byte, or 0 if select failed or an exception was logged.
      Return choice

    End Get
  End Property

  ''' <summary>
  ''' The config is read and written in two separate exclusive sessions. For example, &amp;H5
  ''' becomes &amp;H7 when enabling, and &amp;H7 becomes &amp;H5 when disabling. A Nothing argument
  ''' takes the Else branch, and a failed read leaves only the flag bit written.
  ''' </summary>
  Private Sub enableSingleChannel(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDevice As String, ByVal pSingleChannel As Boolean?)

    Dim cfg As Integer = GetConfig(Adapter, sDevice)
    If (pSingleChannel) Then
      cfg = cfg Or SINGLE_CHANNEL_FLAG
    Else
      cfg = cfg And Not SINGLE_CHANNEL_FLAG
    End If
    SetConfig(Adapter, sDevice, cfg)

  End Sub

  ''' <summary>
  ''' Unlike the public members, this takes no exclusive session; it returns 0 when select fails.
  ''' </summary>
  Private Function getDeviceType(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String) As Byte
    Dim rType As Byte = 0
    If Adapter.select(sDeviceID) Then
      Adapter.putByte(GET_TYPE)
      rType = CSByte(Adapter.getByte)
    End If
    getDeviceType = rType

  End Function

  Private Function getVersion(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String) As Version

    Dim v As New Version

    If Adapter.select(sDeviceID) Then
      Adapter.putByte(GET_VERSION)
      v.lowVersion = CSByte(Adapter.getByte)
      v.highVersion = CSByte(Adapter.getByte)

    End If
    getVersion = v

  End Function

  ''' <summary>
  ''' Writes the whole config byte and replaces every bit, so a caller changing one flag reads the
  ''' byte first, as enableSingleChannel does.
  ''' </summary>
  Public Sub SetConfig(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String, ByVal pConfig As Integer)

    Try

        Adapter.beginExclusive(True)
        If Adapter.select(sDeviceID) Then
            Adapter.putByte(SET_CONFIG)
            Adapter.putByte(pConfig)
        End If
    Catch ex As Exception
      hsWritelog("xapmcs1Wire", "HBHub4 SetConfig " & ex.Message)
    Finally
      Adapter.endExclusive()

    End Try


  End Sub

  Public Function GetConfig(ByVal Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByVal sDeviceID As String) As Integer


    Dim byCfg As Integer = 0
    Try

        Adapter.beginExclusive(True)
        If Adapter.select(sDeviceID) Then
            Adapter.putByte(GET_CONFIG)
            byCfg = Adapter.getByte()
        End If
    Catch ex As Exception
      hsWritelog("xapmcs1Wire", "HBHub4 GetConfig " & ex.Message)
    Finally
      Adapter.endExclusive()

    End Try
    ' 0 when select fails or an exception is logged, which callers cannot tell apart from a config
    ' of 0.
    Return byCfg

  End Function

End Module
End Namespace

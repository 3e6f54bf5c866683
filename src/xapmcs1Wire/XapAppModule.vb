' Holds the plugin's identity constants, the names of its INI file and sections, and a debug flag
' that tsoNet reads. tsoNet wraps one FileStream that stays open from construction until Close.
' The stream is shared for reading and writing. Lines are written to it as ASCII and flushed one
' by one, and ReadAll reads the whole file through a second stream on the same path. Close runs on
' demand or during finalization, and a repeated call does nothing.
Option Strict Off
Option Explicit On
Imports System.io
Imports System
Imports System.Text
Imports xapHTTPTray

Namespace xapmcs1Wire
Module XapAppModule

	Public Const PLUGIN_PROJECT As String = "VB\xap1WireBSCText"
    ''' <summary>
    ''' Default UID, used by xap1Wire when the ONEWIRE section of the INI file has no UID key.
    ''' </summary>
    Public Const PLUGIN_XAP_UID As String = "FF.0005:00" 'Logical device

  
    Public Const PLUGIN_XAP_SOURCE_BASE As String = "branelor.OneWire" ' Xap160
    ''' <summary>
    ''' Not a constant: xap1Wire_Load builds it from the base and the computer name, and it stays
    ''' empty until then.
    ''' </summary>
    Public PLUGIN_XAP_SOURCE As String ' Xap161

    Public Const PLUGIN_NAME As String = "xapmcs1Wire"
    Public Const PLUGIN_DEBUG As String = "xapmcs1Wire_Debug"
    ''' <summary>
    ''' When set, tsoNet logs each file it closes.
    ''' </summary>
    Public gDebugLogCommand As Boolean


    ''' <summary>
    ''' Same file name as DEVICES_INI_FILE, so general settings and device sections live in one INI
    ''' file.
    ''' </summary>
    Public Const XAP_INI_FILE As String = "xapmcs1Wire.ini"
    Public Const XAP_INI_MASTER_FILE As String = "branelorXap.ini"
    Public Const XAP_INI_MASTER_GROUP As String = "Interface"


    ''' <summary>
    ''' xap1Wire reads UID, HTTPPort, HeaderLinks and DebugLog from this section, and
    ''' SetInternalValue forwards writes only for keys in it.
    ''' </summary>
    Public Const GENERAL_GROUP As String = "ONEWIRE"

    Public Const XAP_GROUP As String = "Xap"



    'The following need to be unique to each plugin
    Public Const DEVICES_INI_FILE As String = "xapmcs1Wire.ini"


    ''' <summary>
    ''' Section names used for per-device settings in the shared INI file.
    ''' </summary>
    Public Const DEVICES_VALUE_GROUP As String = "DEVICES_VALUE"
    Public Const DEVICES_LASTCHANGE_GROUP As String = "DEVICES_LASTCHANGE"
    Public Const DEVICES_CAL_GROUP As String = "DEVICES_CAL"
    Public Const DEVICES_INDEX_GROUP As String = "DEVICES_INDEX"
    Public Const DEVICES_NAME_GROUP As String = "DEVICES_NAME"
    Public Const DEVICES_POLL_GROUP As String = "DEVICES_POLL"
    Public Const DEVICES_IGNORE_GROUP As String = "DEVICES_IGNORE"
    Public Const DEVICES_RESOLUTION_GROUP As String = "DEVICES_RESOLUTION"
    Public Const DEVICES_TYPE_GROUP As String = "DEVICES_TYPE"
    Public Const DEVICES_PORT_GROUP As String = "DEVICES_PORT"
    Public Const DEVICES_REVERSE_GROUP As String = "DEVCIES_REVERSEPOLARITY"
    Public Const SIGNIFICANT_DIGITS_GROUP As String = "SIGNIFICANT_DIGITS"

End Module

#Region "tsoNet"

    Public Class tsoNet
        ''' <summary>
        ''' Open from the constructor until Close, which sets it to Nothing.
        ''' </summary>
        Dim oFileStream As FileStream
        Dim sFile As String

        Sub New(ByVal sFileName As String)
            sFile = sFileName
            ' OpenOrCreate creates an empty file when none exists. FileShare.ReadWrite lets other
            ' handles, including the one ReadAll opens, read and write while this one is held.
            oFileStream = New FileStream(sFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        End Sub

        Private Sub Class_Terminate()
            Close()
        End Sub
        ''' <summary>
        ''' Closes the stream if the caller never did. Close's Nothing check makes the second call
        ''' harmless.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Class_Terminate()
            MyBase.Finalize()
        End Sub

        Sub Clear()
            'Clear the contents of the file
            oFileStream.SetLength(0)
            ' Rewinds after truncation so the next Writeline starts at offset 0.
            oFileStream.Seek(0, SeekOrigin.Begin)
        End Sub
        Sub Close()
            If oFileStream Is Nothing Then Exit Sub
            If gDebugLogCommand Then
                If oFileStream.CanRead Then
                    hsWriteLog(PLUGIN_DEBUG, "TSONet Close " & sFile & " ,FileLength=" & CStr(oFileStream.Length))
                Else
                    hsWriteLog(PLUGIN_DEBUG, "TSONet Close " & sFile & " Cannot be read")
                End If
            End If
            oFileStream.Close()
            oFileStream.Dispose()
            ' Clearing the field makes any later Close, such as the one from Finalize, return at
            ' the first check.
            oFileStream = Nothing

        End Sub

        Sub Writeline(ByVal s As String)
            Dim encoder As New System.Text.ASCIIEncoding
            ' ASCII encoding turns characters above 127 into '?'. CRLF is added, so "abc" writes 5
            ' bytes.
            Dim data As Byte() = encoder.GetBytes(s & vbCrLf)
            oFileStream.Write(data, 0, data.Length)
            ' Flushing each line makes it visible at once to other readers of the shared file.
            oFileStream.Flush()
        End Sub
        Function ReadAll() As String
            ReadAll = ""
            Try
                ' Sized from the main stream's current length. For a length of 0 the array is
                ' empty, the loop is skipped and "" is returned.
                Dim ByteArray(oFileStream.Length - 1) As Byte
                Dim FileLength As Integer = oFileStream.Length
                Dim Start As Integer = 0
                'We must get a local copy of the file to read, otherwise the writes become corrupted.
                Dim FileLocal As FileStream = New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

                ' Read may return fewer bytes than asked, so the loop advances Start and shrinks
                ' the count. For a 10-byte file, a first read of 6 leaves 4 to request from offset
                ' 6. It stops early if Read returns 0, and any unread bytes stay zero.
                While FileLength > 0
                    Dim Read As Integer = FileLocal.Read(ByteArray, Start, FileLength)
                    If Read = 0 Then Exit While
                    Start += Read
                    FileLength -= Read
                End While
                ' Reset to the array size only for the debug line below.
                FileLength = ByteArray.Length


                StatusASP.ShowTime("ReadAll " & sFile & " ,Length=" & CStr(FileLength) & ", FileLength=" & CStr(oFileStream.Length)) 'for debug
                Dim encoder As New System.Text.ASCIIEncoding
                ReadAll = encoder.GetString(ByteArray)

                FileLocal.Close()
                FileLocal = Nothing
            Catch ex As System.IO.FileNotFoundException
                hsWritelog("xapmcs1Wire", "tsoNet ReadAll " & ex.Message)
            End Try

            Return ReadAll


        End Function

    End Class

#End Region

End Namespace

' Stand-in for the host library xapHTTPTray, written for this project (the original cannot be had).
' Windows-style ini files under <AppPath>/Config, cached in memory and written through on each save.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Collections.Generic

Namespace xapHTTPTray
    ''' <summary>
    ''' Ini files under the program folder's Config folder are parsed into IniFile objects that hold
    ''' ordered IniSection lists, whose Keys and Values lists stay parallel, and section and key
    ''' names are matched ignoring case. The IniCache module keeps one IniFile per full path under a
    ''' single lock. It reloads a file when the last write time on disk differs and no save is
    ''' pending. After each SetValue or ClearSection it rewrites the whole file as UTF-8 without a
    ''' byte order mark. A save that throws leaves Dirty set, so GetFile stops reloading that file
    ''' and Flush tries the save again.
    ''' </summary>
    Friend Class IniSection
        Public Name As String
        Public Keys As New List(Of String)
        Public Values As New List(Of String)

        Public Function IndexOfKey(ByVal sKey As String) As Integer
            For i As Integer = 0 To Keys.Count - 1
                If String.Equals(Keys(i), sKey, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function
    End Class

    Friend Class IniFile
        Public Path As String
        Public Sections As New List(Of IniSection)
        Public LastWrite As DateTime = DateTime.MinValue
        Public Dirty As Boolean

        Public Function FindSection(ByVal sName As String) As IniSection
            For Each oSection As IniSection In Sections
                If String.Equals(oSection.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return oSection
            Next
            Return Nothing
        End Function

        Public Sub Load()
            Sections.Clear()
            Dirty = False
            LastWrite = DateTime.MinValue
            If Not File.Exists(Path) Then Exit Sub
            LastWrite = File.GetLastWriteTimeUtc(Path)
            Dim oCurrent As IniSection = Nothing
            For Each sRaw As String In File.ReadAllLines(Path)
                Dim sLine As String = sRaw.TrimEnd(ControlChars.Cr)
                Dim sTrim As String = sLine.Trim()
                If sTrim.StartsWith("[") And sTrim.EndsWith("]") Then
                    Dim sName As String = sTrim.Substring(1, sTrim.Length - 2).Trim()
                    oCurrent = FindSection(sName)
                    If oCurrent Is Nothing Then
                        oCurrent = New IniSection
                        oCurrent.Name = sName
                        Sections.Add(oCurrent)
                    End If
                ElseIf oCurrent IsNot Nothing Then
                    Dim p As Integer = sLine.IndexOf("="c)
                    If p > 0 Then
                        Dim sKey As String = sLine.Substring(0, p).Trim()
                        ' The first of two equal keys wins, as with Windows.
                        If sKey <> "" And oCurrent.IndexOfKey(sKey) < 0 Then
                            oCurrent.Keys.Add(sKey)
                            oCurrent.Values.Add(sLine.Substring(p + 1))
                        End If
                    End If
                End If
            Next
        End Sub

        Public Sub Save()
            Dirty = True
            Dim sb As New System.Text.StringBuilder
            For Each oSection As IniSection In Sections
                sb.Append("[").Append(oSection.Name).Append("]").Append(vbCrLf)
                For i As Integer = 0 To oSection.Keys.Count - 1
                    sb.Append(oSection.Keys(i)).Append("=").Append(oSection.Values(i)).Append(vbCrLf)
                Next
                sb.Append(vbCrLf)
            Next
            Directory.CreateDirectory(IO.Path.GetDirectoryName(Path))
            File.WriteAllText(Path, sb.ToString(), New System.Text.UTF8Encoding(False))
            LastWrite = File.GetLastWriteTimeUtc(Path)
            Dirty = False
        End Sub
    End Class

    ''' <summary>
    ''' One cache for the whole process, keyed by the file's full path, so every Application object
    ''' sees the same settings.
    ''' </summary>
    Friend Module IniCache
        Private ReadOnly oLock As New Object
        Private ReadOnly oFiles As New Dictionary(Of String, IniFile)

        Private Function FilePath(ByVal sFile As String) As String
            Dim sName As String = CStr(sFile).Replace("\"c, IO.Path.DirectorySeparatorChar)
            Return IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config", sName))
        End Function

        ''' <summary>The cached file; read again when the file on disk changed and nothing is pending.</summary>
        Private Function GetFile(ByVal sFile As String) As IniFile
            Dim sPath As String = FilePath(sFile)
            Dim oFile As IniFile = Nothing
            If Not oFiles.TryGetValue(sPath, oFile) Then
                oFile = New IniFile
                oFile.Path = sPath
                oFile.Load()
                oFiles(sPath) = oFile
            ElseIf Not oFile.Dirty Then
                Dim dWrite As DateTime = DateTime.MinValue
                If File.Exists(sPath) Then dWrite = File.GetLastWriteTimeUtc(sPath)
                If dWrite <> oFile.LastWrite Then oFile.Load()
            End If
            Return oFile
        End Function

        Private Sub TrySave(ByVal oFile As IniFile)
            Try
                oFile.Save()
            Catch ex As Exception
                ' Stays Dirty; FlushIniCache tries again.
            End Try
        End Sub

        Public Function GetValue(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String, ByVal sFile As String) As String
            SyncLock oLock
                Dim oSection As IniSection = GetFile(sFile).FindSection(Trim(sSection))
                If oSection Is Nothing Then Return sDefault
                Dim i As Integer = oSection.IndexOfKey(Trim(sKey))
                If i < 0 Then Return sDefault
                Return oSection.Values(i)
            End SyncLock
        End Function

        Public Sub SetValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)
            SyncLock oLock
                Dim oFile As IniFile = GetFile(sFile)
                Dim oSection As IniSection = oFile.FindSection(Trim(sSection))
                If oSection Is Nothing Then
                    oSection = New IniSection
                    oSection.Name = Trim(sSection)
                    oFile.Sections.Add(oSection)
                End If
                ' A line break would end the entry early in the file.
                sValue = Replace(Replace(sValue, vbCr, " "), vbLf, " ")
                Dim i As Integer = oSection.IndexOfKey(Trim(sKey))
                If i < 0 Then
                    oSection.Keys.Add(Trim(sKey))
                    oSection.Values.Add(sValue)
                Else
                    oSection.Values(i) = sValue
                End If
                TrySave(oFile)
            End SyncLock
        End Sub

        Public Function GetSection(ByVal sSection As String, ByVal sFile As String) As String
            SyncLock oLock
                Dim oSection As IniSection = GetFile(sFile).FindSection(Trim(sSection))
                If oSection Is Nothing Then Return ""
                Dim sEntries As New List(Of String)
                For i As Integer = 0 To oSection.Keys.Count - 1
                    sEntries.Add(oSection.Keys(i) & "=" & oSection.Values(i))
                Next
                Return String.Join(vbNullChar, sEntries.ToArray())
            End SyncLock
        End Function

        Public Sub ClearSection(ByVal sSection As String, ByVal sFile As String)
            SyncLock oLock
                Dim oFile As IniFile = GetFile(sFile)
                Dim oSection As IniSection = oFile.FindSection(Trim(sSection))
                If oSection Is Nothing Then Exit Sub
                oFile.Sections.Remove(oSection)
                TrySave(oFile)
            End SyncLock
        End Sub

        Public Sub Flush()
            SyncLock oLock
                For Each oFile As IniFile In oFiles.Values
                    If oFile.Dirty Then TrySave(oFile)
                Next
            End SyncLock
        End Sub
    End Module
End Namespace

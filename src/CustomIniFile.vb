Imports System.IO

''' <summary>
''' A plain-text INI file: [section] lines, key=value lines, and ; or # comment lines. Sections and
''' keys match without regard to case. Every read opens the file again, so changes written by
''' another script are seen at once. The path may use \ separators; they are mapped to the
''' platform's separator.
''' </summary>
Public Class IniFile
    Public sPath As String

    Public Sub New(ByVal sFile As String)
        sPath = sFile.Replace("\"c, Path.DirectorySeparatorChar)
    End Sub

    ''' <summary>
    ''' Returns the value of key in section, or Nothing when the file, the section or the key is
    ''' missing.
    ''' </summary>
    Public Function ReadINI(ByVal sSection As String, ByVal sKey As String) As String
        If Not File.Exists(sPath) Then Return Nothing
        Dim sCurrent As String = ""
        For Each sLine As String In File.ReadAllLines(sPath)
            Dim s As String = sLine.Trim()
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                sCurrent = s.Substring(1, s.Length - 2).Trim()
            ElseIf String.Equals(sCurrent, sSection, StringComparison.OrdinalIgnoreCase) AndAlso s.Contains("=") AndAlso Not s.StartsWith(";") AndAlso Not s.StartsWith("#") Then
                If String.Equals(s.Substring(0, s.IndexOf("=")).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                    Return s.Substring(s.IndexOf("=") + 1).Trim()
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets key in section to value. The key's line is replaced where it exists; otherwise the key
    ''' is added at the end of its section, and a missing section is added at the end of the file.
    ''' The file (and its folder) are created when missing.
    ''' </summary>
    Public Sub WriteINI(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        Dim lines As New List(Of String)
        If File.Exists(sPath) Then lines.AddRange(File.ReadAllLines(sPath))

        Dim iSection As Integer = -1  ' index of the section's header line
        Dim iInsert As Integer = -1   ' index after the section's last non-blank line
        Dim sCurrent As String = ""
        For i As Integer = 0 To lines.Count - 1
            Dim s As String = lines(i).Trim()
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                sCurrent = s.Substring(1, s.Length - 2).Trim()
                If iSection = -1 AndAlso String.Equals(sCurrent, sSection, StringComparison.OrdinalIgnoreCase) Then
                    iSection = i
                    iInsert = i + 1
                End If
            ElseIf String.Equals(sCurrent, sSection, StringComparison.OrdinalIgnoreCase) AndAlso iSection <> -1 AndAlso s <> "" Then
                If s.Contains("=") AndAlso Not s.StartsWith(";") AndAlso Not s.StartsWith("#") AndAlso String.Equals(s.Substring(0, s.IndexOf("=")).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = sKey & "=" & sValue
                    File.WriteAllLines(sPath, lines)
                    Exit Sub
                End If
                iInsert = i + 1
            End If
        Next

        If iSection = -1 Then
            If lines.Count > 0 AndAlso lines(lines.Count - 1).Trim() <> "" Then lines.Add("")
            lines.Add("[" & sSection & "]")
            lines.Add(sKey & "=" & sValue)
        Else
            lines.Insert(iInsert, sKey & "=" & sValue)
        End If
        Dim sDir As String = Path.GetDirectoryName(sPath)
        If sDir <> "" AndAlso Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
        File.WriteAllLines(sPath, lines)
    End Sub
End Class

''' <summary>
''' The script's settings files (the settings file, the shared menu file and the suit files).
''' </summary>
Public Class CustomIniFile
    Inherits IniFile

    Public Sub New(ByVal sFile As String)
        MyBase.New(sFile)
    End Sub

    ''' <summary>
    ''' Returns the value of key in section, or sDefault when it is missing. With bWriteDefault, a
    ''' missing key is written to the file with the default, so the file lists every setting after
    ''' the first start.
    ''' </summary>
    Public Function settingsGetString(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String, ByVal bWriteDefault As Boolean) As String
        Dim sValue As String = ReadINI(sSection, sKey)
        If sValue Is Nothing Then
            If bWriteDefault Then WriteINI(sSection, sKey, sDefault)
            Return sDefault
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Writes a Boolean as True or False. Takes the key before the section, as its callers pass them.
    ''' </summary>
    Public Sub WriteINIBool(ByVal sKey As String, ByVal sSection As String, ByVal bValue As Boolean)
        WriteINI(sSection, sKey, If(bValue, "True", "False"))
    End Sub
End Class

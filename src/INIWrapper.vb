Imports System.IO

''' <summary>
''' Reads and writes the teller client's settings file (INI): [section] lines, key=value lines and
''' ; comments. Sections and keys are matched without regard to case.
''' </summary>
Public Class INIWrapper
    Private m_sFileName As String

    Public Sub New(ByVal sFileName As String)
        m_sFileName = sFileName
    End Sub

    ''' <summary>The settings file in the teller client's folder.</summary>
    Public Shared Function GetIniFileName(ByVal sClientFolder As String) As String
        Return Path.Combine(sClientFolder, "VALNEVIKCentral.ini")
    End Function

    ''' <summary>The log file path, with its folder made.</summary>
    Public Shared Function GetLogFileDir(ByVal sLogFile As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(sLogFile)))
        Return sLogFile
    End Function

    ''' <summary>Index of the key's line, or -1; iSectionEnd gets the line after the section's last line, or -1 when there is no such section.</summary>
    Private Function FindKey(ByVal lines As List(Of String), ByVal sSection As String, ByVal sKey As String, ByRef iSectionEnd As Integer) As Integer
        Dim bInSection As Boolean = False
        iSectionEnd = -1
        For i As Integer = 0 To lines.Count - 1
            Dim sLine As String = lines(i).Trim()
            If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                bInSection = String.Equals(sLine.Substring(1, sLine.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase)
                If bInSection Then iSectionEnd = i + 1
            ElseIf bInSection Then
                If sLine <> "" Then iSectionEnd = i + 1
                Dim iEq As Integer = sLine.IndexOf("="c)
                If Not sLine.StartsWith(";") AndAlso iEq > 0 AndAlso String.Equals(sLine.Substring(0, iEq).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function

    Private Function ReadLines() As List(Of String)
        If Not File.Exists(m_sFileName) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(m_sFileName))
    End Function

    Public Function GetString(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
        Dim lines As List(Of String) = ReadLines()
        Dim i As Integer = FindKey(lines, sSection, sKey, 0)
        If i < 0 Then Return sDefault
        Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
    End Function

    ''' <summary>Numbers are True when not 0; True/False and Yes/No are read as words; anything else gives the default.</summary>
    Public Function GetBoolean(ByVal sSection As String, ByVal sKey As String, ByVal bDefault As Boolean) As Boolean
        Dim sValue As String = GetString(sSection, sKey, "")
        If IsNumeric(sValue) Then Return CDbl(sValue) <> 0
        Select Case sValue.ToLowerInvariant()
            Case "true", "yes"
                Return True
            Case "false", "no"
                Return False
        End Select
        Return bDefault
    End Function

    Public Function GetInteger(ByVal sSection As String, ByVal sKey As String, ByVal iDefault As Integer) As Integer
        Dim iValue As Integer
        If Integer.TryParse(GetString(sSection, sKey, ""), iValue) Then Return iValue
        Return iDefault
    End Function

    ''' <summary>Changes the key, or adds it (and its section) when missing.</summary>
    Public Sub WriteString(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        Dim lines As List(Of String) = ReadLines()
        Dim iSectionEnd As Integer
        Dim i As Integer = FindKey(lines, sSection, sKey, iSectionEnd)
        If i >= 0 Then
            lines(i) = sKey + "=" + sValue
        ElseIf iSectionEnd >= 0 Then
            lines.Insert(iSectionEnd, sKey + "=" + sValue)
        Else
            lines.Add("[" + sSection + "]")
            lines.Add(sKey + "=" + sValue)
        End If
        File.WriteAllLines(m_sFileName, lines.ToArray())
    End Sub
End Class

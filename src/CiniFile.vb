Imports System.IO
Imports System.Text

''' <summary>
''' Reads and writes one INI file: [section] headers, each followed by its key=value lines.
''' Section and key names match in any case.
''' </summary>
Public Class CiniFile

    Private m_Path As String = ""

    Public Property INIFile() As String
        Get
            Return m_Path
        End Get
        Set(ByVal value As String)
            m_Path = value.Replace("\"c, Path.DirectorySeparatorChar)
        End Set
    End Property

    ''' <summary>
    ''' The key's value in its section, or "" when the file, the section or the key is missing.
    ''' </summary>
    Public Function GetFile(ByVal section As String, ByVal key As String) As String
        If Not File.Exists(m_Path) Then Return ""
        Dim lines() As String = File.ReadAllLines(m_Path, Encoding.Default)
        Dim i As Integer = FindKey(lines, section, key)
        If i < 0 Then Return ""
        Return lines(i).Substring(lines(i).IndexOf("="c) + 1)
    End Function

    ''' <summary>
    ''' Replaces the key's value, or adds the key at the end of its section, adding the section at
    ''' the end of the file when it is missing. The file and its folder are created when missing.
    ''' </summary>
    Public Sub WriteFile(ByVal section As String, ByVal key As String, ByVal value As String)
        Dim lines As New List(Of String)
        If File.Exists(m_Path) Then
            lines.AddRange(File.ReadAllLines(m_Path, Encoding.Default))
        Else
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(m_Path)))
        End If
        Dim entry As String = key & "=" & value
        Dim i As Integer = FindKey(lines.ToArray, section, key)
        If i >= 0 Then
            lines(i) = entry
        Else
            Dim start As Integer = FindSection(lines.ToArray, section)
            If start < 0 Then
                lines.Add("[" & section & "]")
                lines.Add(entry)
            Else
                ' After the section's last key, before the blank lines that end it.
                Dim last As Integer = start
                For j As Integer = start + 1 To lines.Count - 1
                    If lines(j).Trim.StartsWith("[") Then Exit For
                    If lines(j).Trim <> "" Then last = j
                Next
                lines.Insert(last + 1, entry)
            End If
        End If
        File.WriteAllLines(m_Path, lines, Encoding.Default)
    End Sub

    Private Shared Function FindSection(ByVal lines() As String, ByVal section As String) As Integer
        For i As Integer = 0 To lines.Length - 1
            If String.Equals(lines(i).Trim, "[" & section & "]", StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Private Shared Function FindKey(ByVal lines() As String, ByVal section As String, ByVal key As String) As Integer
        Dim start As Integer = FindSection(lines, section)
        If start < 0 Then Return -1
        For i As Integer = start + 1 To lines.Length - 1
            If lines(i).Trim.StartsWith("[") Then Exit For
            Dim pos As Integer = lines(i).IndexOf("="c)
            If pos > 0 AndAlso String.Equals(lines(i).Substring(0, pos).Trim, key, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

End Class

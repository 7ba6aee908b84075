Imports System.IO
Imports System.Text

Namespace Global.MyINI
    ''' <summary>
    ''' A [section] key=value settings file. The lines are kept as read, so Save writes the other
    ''' sections, keys and comments back unchanged and in their order.
    ''' </summary>
    Public Class IniFile
        Private ReadOnly _lines As New List(Of String)

        Public Sub New()
        End Sub

        Public Sub Load(path As String)
            _lines.Clear()
            _lines.AddRange(File.ReadAllLines(path, Encoding.UTF8))
        End Sub

        Public Sub Save(path As String)
            File.WriteAllLines(path, _lines, New UTF8Encoding(False))
        End Sub

        ''' <summary>The value of the key in the section, or "" when absent.</summary>
        Public Function GetKeyValue(section As String, key As String) As String
            Dim i As Integer = FindKey(section, key)
            If i < 0 Then Return ""
            Dim line As String = _lines(i)
            Return line.Substring(line.IndexOf("="c) + 1).Trim()
        End Function

        ''' <summary>Sets the key, adding it at the end of its section (or a new section) when absent.</summary>
        Public Sub SetKeyValue(section As String, key As String, value As String)
            Dim i As Integer = FindKey(section, key)
            If i >= 0 Then
                _lines(i) = key & "=" & value
                Return
            End If
            Dim s As Integer = FindSection(section)
            If s < 0 Then
                _lines.Add("[" & section & "]")
                _lines.Add(key & "=" & value)
                Return
            End If
            ' After the section's last non-empty line.
            Dim last As Integer = s
            For j As Integer = s + 1 To _lines.Count - 1
                If IsSection(_lines(j)) Then Exit For
                If _lines(j).Trim() <> "" Then last = j
            Next
            _lines.Insert(last + 1, key & "=" & value)
        End Sub

        Private Shared Function IsSection(line As String) As Boolean
            Dim t As String = line.Trim()
            Return t.StartsWith("[") AndAlso t.EndsWith("]")
        End Function

        Private Function FindSection(section As String) As Integer
            For i As Integer = 0 To _lines.Count - 1
                If IsSection(_lines(i)) AndAlso String.Equals(_lines(i).Trim().Trim("["c, "]"c).Trim(), section, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Private Function FindKey(section As String, key As String) As Integer
            Dim s As Integer = FindSection(section)
            If s < 0 Then Return -1
            For i As Integer = s + 1 To _lines.Count - 1
                Dim t As String = _lines(i).Trim()
                If IsSection(t) Then Exit For
                If t.StartsWith(";") OrElse t.StartsWith("#") OrElse t.IndexOf("="c) < 0 Then Continue For
                If String.Equals(t.Substring(0, t.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function
    End Class
End Namespace

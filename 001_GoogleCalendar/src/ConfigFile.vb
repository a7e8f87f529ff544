Imports System.IO

''' <summary>
''' Reads values from an ini file such as hw2000.ini, as GetPrivateProfileString does: section and
''' key names ignore case, and a missing file, section or key gives the default.
''' </summary>
Public Class ConfigFile

    Private ReadOnly _path As String

    Public Sub New(path As String)
        _path = path
    End Sub

    ''' <summary>
    ''' Returns at most size - 1 characters of the value, as the Windows call does.
    ''' </summary>
    Public Function ReadValue(section As String, key As String, defaultValue As String, size As Integer) As String
        Dim value As String = defaultValue
        Dim inSection As Boolean = False
        If Not File.Exists(_path) Then Return defaultValue
        For Each rawLine As String In File.ReadAllLines(_path, System.Text.Encoding.Default)
            Dim line As String = rawLine.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso line.Contains("=") Then
                If String.Equals(line.Substring(0, line.IndexOf("=")).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    value = line.Substring(line.IndexOf("=") + 1).Trim()
                    Exit For
                End If
            End If
        Next
        If value.Length >= size Then value = value.Substring(0, size - 1)
        Return value
    End Function

End Class

' Stand-in for the SkFile library's INI reader (GetPrivateProfileString): reads a real INI file
' by section and key, names compared without regard to case.
Imports System.IO
Imports System.Text

Namespace SkFile

    Public Class SkFile
        Public Function IniFile_Get(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FilePath As String) As String
            If Not File.Exists(FilePath) Then Return DefaultValue
            Dim current As String = Nothing
            For Each line As String In File.ReadAllLines(FilePath, Encoding.Default)
                Dim t As String = line.Trim()
                If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                    current = t.Substring(1, t.Length - 2).Trim()
                ElseIf String.Equals(current, Section, StringComparison.OrdinalIgnoreCase) AndAlso t.Contains("=") Then
                    Dim eq As Integer = t.IndexOf("="c)
                    If String.Equals(t.Substring(0, eq).Trim(), Key, StringComparison.OrdinalIgnoreCase) Then Return t.Substring(eq + 1).Trim()
                End If
            Next
            Return DefaultValue
        End Function
    End Class

End Namespace

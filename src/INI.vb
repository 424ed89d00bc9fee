''' <summary>
''' Reads settings from .ini files in the way of Windows' private profile files, in managed code.
''' </summary>
Public Module INI
    ''' <summary>
    ''' The value of the key in that section of the file, trimmed, or the default where the file, the
    ''' section or the key is missing. Section and key names match without regard to case.
    ''' </summary>
    Public Function GetStrFromINI(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal path As String) As String
        If Not File.Exists(path) Then Return defaultValue
        Dim inSection As Boolean = False
        For Each line As String In File.ReadAllLines(path)
            line = line.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso line.Contains("=") Then
                Dim eq As Integer = line.IndexOf("=")
                If String.Equals(line.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return line.Substring(eq + 1).Trim()
                End If
            End If
        Next
        Return defaultValue
    End Function
End Module

' Stand-in for the two functions of Windows' kernel32 that the add-in calls, which cannot be loaded
' here: GetPrivateProfileStringA reads an ini file, GetTempPathA gives the temp folder. As the real
' ones, each fills the caller's buffer up to a NUL and returns the length of what it copied.
Imports System.IO

Public Module Kernel32
    ''' <summary>
    ''' Looks up lpKeyName in section lpAppName of the ini file lpFileName, a Windows-style path;
    ''' section and key match ignoring case, and the value is read as ANSI (code page 1252) and
    ''' trimmed. A missing file, section or key gives lpDefault.
    ''' </summary>
    Public Function GetPrivateProfileStringA(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim value As String = lpDefault
        Dim fileName As String = lpFileName.Replace("\"c, Path.DirectorySeparatorChar)
        Dim section As String = Nothing
        If File.Exists(fileName) Then
            For Each line As String In File.ReadAllLines(fileName, System.Text.Encoding.GetEncoding(1252))
                line = line.Trim()
                Dim eq As Integer = line.IndexOf("="c)
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf eq > 0 AndAlso String.Equals(section, lpAppName, StringComparison.OrdinalIgnoreCase) _
                        AndAlso String.Equals(line.Substring(0, eq).Trim(), lpKeyName, StringComparison.OrdinalIgnoreCase) Then
                    value = line.Substring(eq + 1).Trim()
                    Exit For
                End If
            Next
        End If
        value = Left(value, nSize - 1)
        lpReturnedString = value & vbNullChar
        Return value.Length
    End Function

    Public Function GetTempPathA(ByVal nBufferLength As Integer, ByRef lpBuffer As String) As Integer
        Dim tempPath As String = Path.GetTempPath()
        lpBuffer = tempPath & vbNullChar
        Return tempPath.Length
    End Function
End Module

Imports System.IO
Imports System.Text

''' <summary>
''' Stand-in for the Windows profile functions GetPrivateProfileString and
''' WritePrivateProfileString of kernel32, which do not exist under Mono. It reads and writes the
''' same "[section]" / "key=value" files, in Shift_JIS.
''' </summary>
Module ProfileString
    Private ReadOnly IniEncoding As Encoding = Encoding.GetEncoding("Shift_JIS")

    ''' <summary>
    ''' Fills lpReturnedString with the value, or lpDefault when the file, section or key is
    ''' missing, cut to nSize - 1 characters and followed by a null character. Returns the number
    ''' of characters copied.
    ''' </summary>
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String,
                                            ByVal lpDefault As String, ByRef lpReturnedString As String,
                                            ByVal nSize As Int32, ByVal lpFileName As String) As Int32
        Dim value As String = lpDefault
        Dim lines As List(Of String) = ReadLines(lpFileName)
        Dim index As Integer = FindKey(lines, lpApplicationName, lpKeyName)
        If index >= 0 Then
            value = lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim()
        End If
        If value.Length > nSize - 1 Then
            value = value.Substring(0, nSize - 1)
        End If
        lpReturnedString = value & vbNullChar
        Return value.Length
    End Function

    ''' <summary>
    ''' Creates the file, the section or the key as needed and replaces an existing value; every
    ''' other line stays as it was. Returns 1 on success.
    ''' </summary>
    Public Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String,
                                              ByVal lpString As String, ByVal lpFileName As String) As Int32
        Dim lines As List(Of String) = ReadLines(lpFileName)
        Dim entry As String = lpKeyName & "=" & lpString
        Dim index As Integer = FindKey(lines, lpApplicationName, lpKeyName)
        If index >= 0 Then
            lines(index) = entry
        Else
            Dim section As Integer = lines.FindIndex(Function(l) l.Trim().Equals("[" & lpApplicationName & "]", StringComparison.OrdinalIgnoreCase))
            If section < 0 Then
                lines.Add("[" & lpApplicationName & "]")
                lines.Add(entry)
            Else
                Dim insertAt As Integer = section + 1
                While insertAt < lines.Count AndAlso Not lines(insertAt).TrimStart().StartsWith("[")
                    insertAt += 1
                End While
                lines.Insert(insertAt, entry)
            End If
        End If
        File.WriteAllLines(lpFileName, lines, IniEncoding)
        Return 1
    End Function

    Private Function ReadLines(ByVal fileName As String) As List(Of String)
        If Not File.Exists(fileName) Then
            Return New List(Of String)
        End If
        Return New List(Of String)(File.ReadAllLines(fileName, IniEncoding))
    End Function

    ''' <summary>
    ''' Index of the key's line within the section, or -1. Names compare without regard to case.
    ''' </summary>
    Private Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String) As Integer
        Dim inSection As Boolean = False
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim()
            If line.StartsWith("[") Then
                inSection = line.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso line.Contains("=") AndAlso
                   line.Substring(0, line.IndexOf("="c)).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function
End Module

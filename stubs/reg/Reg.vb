' Stand-in for Windows' reg.exe and regedit.exe, which are not to be had on Linux.
' Built as SystemRoot\system32\reg.exe and SystemRoot\regedit.exe (the start script sets SystemRoot);
' works on Mono's registry through Microsoft.Win32.Registry. The forms that fMain uses:
'   reg export KEY FILE    regedit /s /e FILE KEY    writes KEY and its subkeys as a .reg file (UTF-16LE)
'   reg import FILE        regedit /s /i FILE        writes the keys and values of a .reg file
Module Reg

    Function Main(ByVal args() As String) As Integer
        Dim words As New List(Of String)(args)
        words.Remove("/s")
        Try
            Select Case words(0).ToLowerInvariant()
                Case "export" : Return Export(words(1), words(2))
                Case "/e" : Return Export(words(2), words(1))
                Case "import", "/i" : Return Import(words(1))
            End Select
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
        Return 1
    End Function

    ' HKCU\... or HKEY_CURRENT_USER\...: the root key, and the path below it in subKey
    Private Function Root(ByVal path As String, ByRef subKey As String) As RegistryKey
        Dim i As Integer = (path & "\").IndexOf("\"c)
        subKey = path.Substring(Math.Min(i + 1, path.Length))
        Select Case path.Substring(0, i).ToUpperInvariant()
            Case "HKCU", "HKEY_CURRENT_USER" : Return Registry.CurrentUser
        End Select
        Throw New ArgumentException("Invalid key name: " & path)
    End Function

    Private Function Export(ByVal keyName As String, ByVal file As String) As Integer
        Dim subKey As String = Nothing
        Dim rootKey As RegistryKey = Root(keyName, subKey)
        Using key As RegistryKey = rootKey.OpenSubKey(subKey)
            If key Is Nothing Then
                Console.Error.WriteLine("The system was unable to find the specified registry key or value.")
                Return 1
            End If
            Dim text As New StringBuilder("Windows Registry Editor Version 5.00" & vbCrLf)
            WriteKey(text, key, rootKey.Name & "\" & subKey)
            IO.File.WriteAllText(file, text.ToString() & vbCrLf, Encoding.Unicode)
        End Using
        Return 0
    End Function

    ' keyName as the caller spelled it: Mono's registry keeps key names in lower case only
    Private Sub WriteKey(ByVal text As StringBuilder, ByVal key As RegistryKey, ByVal keyName As String)
        text.Append(vbCrLf & "[" & keyName & "]" & vbCrLf)
        For Each name As String In key.GetValueNames()
            Dim value As Object = key.GetValue(name)
            text.Append(If(name = "", "@", Quote(name)) & "=")
            Select Case key.GetValueKind(name)
                Case RegistryValueKind.DWord : text.Append("dword:" & CInt(value).ToString("x8"))
                Case RegistryValueKind.Binary : text.Append("hex:" & BitConverter.ToString(CType(value, Byte())).Replace("-", ",").ToLowerInvariant())
                Case Else : text.Append(Quote(value.ToString()))
            End Select
            text.Append(vbCrLf)
        Next
        For Each name As String In key.GetSubKeyNames()
            Using subKey As RegistryKey = key.OpenSubKey(name)
                WriteKey(text, subKey, keyName & "\" & name)
            End Using
        Next
    End Sub

    Private Function Quote(ByVal s As String) As String
        Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    ' A quoted .reg string from s(pos), \\ and \" unescaped; pos is left after the closing quote
    Private Function ReadQuoted(ByVal s As String, ByRef pos As Integer) As String
        Dim text As New StringBuilder
        pos += 1
        While s(pos) <> """"c
            If s(pos) = "\"c Then pos += 1
            text.Append(s(pos))
            pos += 1
        End While
        pos += 1
        Return text.ToString()
    End Function

    Private Function Import(ByVal file As String) As Integer
        Dim lines As New List(Of String)
        Dim key As RegistryKey = Nothing
        Dim subKey As String = Nothing
        For Each line As String In IO.File.ReadAllLines(file)
            ' a hex value that Windows wrapped goes on after ",\"
            If lines.Count > 0 AndAlso lines(lines.Count - 1).EndsWith(",\") Then
                lines(lines.Count - 1) = lines(lines.Count - 1).TrimEnd("\"c) & line.Trim()
            Else
                lines.Add(line.Trim())
            End If
        Next
        For Each line As String In lines
            If line.StartsWith("[-") Then
                Root(line.Substring(2, line.Length - 3), subKey).DeleteSubKeyTree(subKey, False)
                key = Nothing
            ElseIf line.StartsWith("[") Then
                key = Root(line.Substring(1, line.Length - 2), subKey).CreateSubKey(subKey)
            ElseIf key IsNot Nothing AndAlso (line.StartsWith("""") OrElse line.StartsWith("@")) Then
                Dim pos As Integer = 0
                Dim name As String = If(line.StartsWith("@"), "", ReadQuoted(line, pos))
                Dim data As String = line.Substring(line.IndexOf("="c, pos) + 1)
                If data.StartsWith("""") Then
                    key.SetValue(name, ReadQuoted(data, 0))
                ElseIf data.StartsWith("dword:") Then
                    key.SetValue(name, Convert.ToInt32(data.Substring(6), 16), RegistryValueKind.DWord)
                ElseIf data.StartsWith("hex:") Then
                    key.SetValue(name, Array.ConvertAll(data.Substring(4).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries), _
                                                        Function(b) Convert.ToByte(b, 16)), RegistryValueKind.Binary)
                End If
            End If
        Next
        Return 0
    End Function

End Module

''' <summary>
''' Reads and writes plain INI files in managed code: [section] lines and key=value lines, with
''' section and key names matched without regard to case. It serves the program's INI and the
''' .zc3ao configuration files.
''' </summary>
Public Class clsINI

    ''' <summary>
    ''' A missing file, section or key gives def.
    ''' </summary>
    Public Shared Function INI_LEGGI(ByVal file As String, ByVal section As String, ByVal key As String, ByVal def As String) As String
        If Not IO.File.Exists(file) Then Return def
        Dim inSection As Boolean = False
        For Each line As String In IO.File.ReadAllLines(file)
            Dim t As String = line.Trim()
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                inSection = String.Equals(t.Substring(1, t.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso t.Contains("=") Then
                If String.Equals(t.Substring(0, t.IndexOf("=")).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return t.Substring(t.IndexOf("=") + 1).Trim()
                End If
            End If
        Next
        Return def
    End Function

    ''' <summary>
    ''' Replaces the key where the section holds it, else adds it at the end of the section, or adds
    ''' the section at the end of the file. The file, and its folder, are created when missing.
    ''' </summary>
    Public Shared Sub INI_SCRIVI(ByVal file As String, ByVal section As String, ByVal key As String, ByVal value As String)
        Dim lines As New List(Of String)
        If IO.File.Exists(file) Then
            lines.AddRange(IO.File.ReadAllLines(file))
        Else
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(file)))
        End If

        Dim inSection As Boolean = False
        Dim insertAt As Integer = -1
        For i As Integer = 0 To lines.Count - 1
            Dim t As String = lines(i).Trim()
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                If inSection Then Exit For
                inSection = String.Equals(t.Substring(1, t.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                If inSection Then insertAt = i + 1
            ElseIf inSection AndAlso t <> "" Then
                If t.Contains("=") AndAlso String.Equals(t.Substring(0, t.IndexOf("=")).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = key & "=" & value
                    IO.File.WriteAllLines(file, lines.ToArray())
                    Return
                End If
                insertAt = i + 1
            End If
        Next

        If insertAt = -1 Then
            lines.Add("[" & section & "]")
            insertAt = lines.Count
        End If
        lines.Insert(insertAt, key & "=" & value)
        IO.File.WriteAllLines(file, lines.ToArray())
    End Sub

End Class

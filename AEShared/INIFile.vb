''' <summary>
''' Reads and writes a Windows-style INI file ([Section] lines and Key=Value lines). Section and key
''' names are matched without regard to case, as the Windows profile calls do.
''' </summary>
Public Class INIFile

    Private m_Path As String

    Public Sub New(ByVal pPath As String)
        m_Path = pPath
    End Sub

    ''' <summary>
    ''' Gives pDefault when the file, the section or the key is missing.
    ''' </summary>
    Public Function GetString(ByVal pSection As String, ByVal pKey As String, ByVal pDefault As String) As String
        If Not IO.File.Exists(m_Path) Then
            Return pDefault
        End If

        Dim InSection As Boolean = False
        For Each sLine As String In IO.File.ReadAllLines(m_Path)
            Dim sText As String = sLine.Trim
            If sText.StartsWith("[") AndAlso sText.EndsWith("]") Then
                InSection = String.Equals(sText.Substring(1, sText.Length - 2).Trim, pSection, StringComparison.OrdinalIgnoreCase)
            ElseIf InSection AndAlso sText.Contains("=") Then
                Dim nPos As Integer = sText.IndexOf("=")
                If String.Equals(sText.Substring(0, nPos).Trim, pKey, StringComparison.OrdinalIgnoreCase) Then
                    Return sText.Substring(nPos + 1).Trim
                End If
            End If
        Next

        Return pDefault
    End Function

    ''' <summary>
    ''' Replaces the key's value, or adds the key (and its section) when missing. Every other line
    ''' of the file is kept as it was.
    ''' </summary>
    Public Sub WriteString(ByVal pSection As String, ByVal pKey As String, ByVal pValue As String)
        Dim Lines As New List(Of String)
        If IO.File.Exists(m_Path) Then
            Lines.AddRange(IO.File.ReadAllLines(m_Path))
        End If

        Dim SectionLine As Integer = -1
        Dim LastLine As Integer = -1
        For i As Integer = 0 To Lines.Count - 1
            Dim sText As String = Lines(i).Trim
            If sText.StartsWith("[") AndAlso sText.EndsWith("]") Then
                If SectionLine > -1 Then
                    Exit For
                End If
                If String.Equals(sText.Substring(1, sText.Length - 2).Trim, pSection, StringComparison.OrdinalIgnoreCase) Then
                    SectionLine = i
                    LastLine = i
                End If
            ElseIf SectionLine > -1 AndAlso sText <> "" Then
                LastLine = i
                Dim nPos As Integer = sText.IndexOf("=")
                If nPos > -1 AndAlso String.Equals(sText.Substring(0, nPos).Trim, pKey, StringComparison.OrdinalIgnoreCase) Then
                    Lines(i) = pKey & "=" & pValue
                    IO.File.WriteAllLines(m_Path, Lines)
                    Exit Sub
                End If
            End If
        Next

        If SectionLine = -1 Then
            Lines.Add("[" & pSection & "]")
            LastLine = Lines.Count - 1
        End If
        Lines.Insert(LastLine + 1, pKey & "=" & pValue)
        IO.File.WriteAllLines(m_Path, Lines)
    End Sub

End Class

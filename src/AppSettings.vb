' Keeps key=value settings from a text file in memory and writes them back on every change. The
' first Get or Set call loads the file into a dictionary whose keys ignore letter case. Each Set
' overwrites the entry and then rewrites the whole file. Read and write errors are swallowed, so a
' missing or unreadable file simply yields the defaults passed to the Get functions.
Imports System.IO

''' <summary>
''' Eenvoudige instellingenopslag in %LocalAppData%\TorteNix\settings.txt
''' (per regel sleutel=waarde). Hiermee blijven keuzes over programma-herstarts heen bewaard.
''' </summary>
Module AppSettings

    ''' <summary>
    ''' Nothing means not yet loaded. EnsureLoaded replaces it with a dictionary once, and every
    ''' later call reuses that dictionary.
    ''' </summary>
    Private _values As Dictionary(Of String, String) = Nothing

    Private ReadOnly Property SettingsPath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TorteNix", "settings.txt")
        End Get
    End Property

    Private Sub EnsureLoaded()
        If _values IsNot Nothing Then Return

        _values = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Try
            If File.Exists(SettingsPath) Then
                For Each line In File.ReadAllLines(SettingsPath)
                    Dim pos As Integer = line.IndexOf("="c)

                    ' Requiring pos > 0 skips lines with no '=' and lines that start with '=' (an
                    ' empty key). For "Zoom = 150" the key is "Zoom" and the value "150". A later
                    ' line with the same key in any letter case overwrites the earlier one.
                    If pos > 0 Then
                        _values(line.Substring(0, pos).Trim()) = line.Substring(pos + 1).Trim()
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Save()
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsPath))

            Dim lines As New List(Of String)()

            For Each pair In _values
                lines.Add(pair.Key & "=" & pair.Value)
            Next

            ' The file is regenerated from the dictionary alone, so any lines that were skipped
            ' while loading are not written back.
            File.WriteAllLines(SettingsPath, lines)
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetBoolean(name As String, defaultValue As Boolean) As Boolean
        EnsureLoaded()

        Dim value As String = Nothing

        If _values.TryGetValue(name, value) Then
            ' Only 1/0 and true/false, in any case, are recognised. Any other stored text falls
            ' through to defaultValue.
            If value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase) Then Return True
            If value = "0" OrElse String.Equals(value, "false", StringComparison.OrdinalIgnoreCase) Then Return False
        End If

        Return defaultValue
    End Function

    Public Sub SetBoolean(name As String, value As Boolean)
        EnsureLoaded()
        _values(name) = If(value, "1", "0")
        Save()
    End Sub

    Public Function GetString(name As String, defaultValue As String) As String
        EnsureLoaded()

        Dim value As String = Nothing

        If _values.TryGetValue(name, value) Then
            Return value
        End If

        Return defaultValue
    End Function

    Public Sub SetString(name As String, value As String)
        EnsureLoaded()
        ' Carriage returns and line feeds become spaces because each entry must stay on one line
        ' of the file. Nothing is stored as an empty string.
        _values(name) = If(value, "").Replace(vbCr, " ").Replace(vbLf, " ")
        Save()
    End Sub
End Module

Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' Style for a circle. Lives in a JSON string in the settings,
''' with app-wide defaults but also under other setting names.
''' </summary>
Public Class CircleStyle
    ''' <summary>
    ''' Colors are stored as ARGB integers so the JSON holds plain numbers. The Color properties
    ''' below are derived and kept out of the JSON.
    ''' </summary>
    Public Property LineColor As Integer = Color.Black.ToArgb()
    Public Property LineWidth As Single = 1.5F
    Public Property FillEnabled As Boolean = False
    Public Property FillColor As Integer = Color.LightYellow.ToArgb()
    Public Property FillOpacity As Integer = 25

    <JsonIgnore>
    Public ReadOnly Property LineColorValue As Color
        Get
            Return Color.FromArgb(LineColor)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property FillColorValue As Color
        Get
            Return Color.FromArgb(FillColor)
        End Get
    End Property

    ' --- App-wide default -----------------------------------------------------

    Public Shared Function Load() As CircleStyle
        Try
            Dim xJson As String = AppSettings.GetString("CircleDefaults", "")
            If xJson <> "" Then
                ' A JSON "null" gives Nothing and falls through to the defaults.
                Dim xStyle = JsonSerializer.Deserialize(Of CircleStyle)(xJson)
                If xStyle IsNot Nothing Then
                    ' Stored values are clamped: a line width below 0.1 becomes 0.1, and an
                    ' opacity of 150 becomes 100 and -5 becomes 0.
                    xStyle.LineWidth = Math.Max(0.1F, xStyle.LineWidth)
                    xStyle.FillOpacity = Math.Max(0, Math.Min(100, xStyle.FillOpacity))
                    Return xStyle
                End If
            End If
        Catch
        End Try
        Return New CircleStyle
    End Function

    Public Sub Save()
        SaveTo("CircleDefaults")
    End Sub

    ' --- Load/save from or to a setting named by the caller -------------------

    ''' <summary>
    ''' Like <see cref="Load"/>, but takes a setting name as the location and a
    ''' fallback when the setting is missing or invalid.
    ''' </summary>
    Public Shared Function LoadFrom(ByVal settingName As String, ByVal fallback As CircleStyle) As CircleStyle
        Try
            Dim xJson As String = AppSettings.GetString(settingName, "")
            If xJson <> "" Then
                Dim xStyle = JsonSerializer.Deserialize(Of CircleStyle)(xJson)
                If xStyle IsNot Nothing Then
                    xStyle.LineWidth = Math.Max(0.1F, xStyle.LineWidth)
                    xStyle.FillOpacity = Math.Max(0, Math.Min(100, xStyle.FillOpacity))
                    Return xStyle
                End If
            End If
        Catch
        End Try
        ' The fallback instance itself is returned, not a copy.
        Return fallback
    End Function

    Public Sub SaveTo(ByVal settingName As String)
        AppSettings.SetString(settingName, JsonSerializer.Serialize(Me))
    End Sub

End Class

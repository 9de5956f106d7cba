''' <summary>
''' Holds a layer tree node's key, name, visibility and child layers; IsLabel is true for any key of
''' zero or below, including the default 0.
''' </summary>
Public Class LayerItem
    Public Property Key As Integer = 0
    Public Property Name As String = ""
    Public Property Visible As Boolean = True
    Public Property Children As List(Of LayerItem) = New List(Of LayerItem)()

    ' キーが 0 以下なら“見出し”扱い
    Public ReadOnly Property IsLabel As Boolean
        Get
            Return Key <= 0
        End Get
    End Property
End Class

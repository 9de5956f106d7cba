' Stands in for Windows.Foundation (WinRT): IAsyncOperation(Of T), the awaitable result of the
' WinRT calls the program makes, and Rect. An operation here is a plain .NET Task underneath.
Namespace Windows.Foundation

    Public Interface IAsyncOperation(Of TResult)
    End Interface

    Friend NotInheritable Class TaskAsyncOperation(Of TResult)
        Implements IAsyncOperation(Of TResult)

        Friend ReadOnly Task As Task(Of TResult)

        Friend Sub New(work As Task(Of TResult))
            Task = work
        End Sub
    End Class

    Public Structure Rect
        Public Sub New(x As Double, y As Double, width As Double, height As Double)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub

        Public Property X As Double
        Public Property Y As Double
        Public Property Width As Double
        Public Property Height As Double
    End Structure

End Namespace

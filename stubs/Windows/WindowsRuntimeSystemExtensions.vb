' Stands in for System.WindowsRuntimeSystemExtensions (System.Runtime.WindowsRuntime.dll): AsTask
' and GetAwaiter, which make a Windows.Foundation.IAsyncOperation(Of T) awaitable.
Imports System.Runtime.CompilerServices
Imports Windows.Foundation

Namespace System

    Public Module WindowsRuntimeSystemExtensions

        <Extension>
        Public Function AsTask(Of TResult)(source As IAsyncOperation(Of TResult)) As Task(Of TResult)
            Return DirectCast(source, TaskAsyncOperation(Of TResult)).Task
        End Function

        <Extension>
        Public Function GetAwaiter(Of TResult)(source As IAsyncOperation(Of TResult)) As TaskAwaiter(Of TResult)
            Return source.AsTask().GetAwaiter()
        End Function

    End Module

End Namespace

' Stands in for System.IO.WindowsRuntimeStreamExtensions (System.Runtime.WindowsRuntime.dll):
' AsRandomAccessStream, which hands a .NET stream to WinRT as an IRandomAccessStream.
Imports System.Runtime.CompilerServices
Imports Windows.Storage.Streams

Namespace System.IO

    Public Module WindowsRuntimeStreamExtensions

        <Extension>
        Public Function AsRandomAccessStream(stream As Stream) As IRandomAccessStream
            If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
            Return New StreamRandomAccessStream(stream)
        End Function

    End Module

End Namespace

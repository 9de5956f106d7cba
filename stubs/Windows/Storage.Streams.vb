' Stands in for Windows.Storage.Streams.IRandomAccessStream (WinRT); here it wraps a .NET stream.
Namespace Windows.Storage.Streams

    Public Interface IRandomAccessStream
    End Interface

    Friend NotInheritable Class StreamRandomAccessStream
        Implements IRandomAccessStream

        Friend ReadOnly Stream As System.IO.Stream

        Friend Sub New(stream As System.IO.Stream)
            Me.Stream = stream
        End Sub
    End Class

End Namespace

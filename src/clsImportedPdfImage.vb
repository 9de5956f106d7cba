''' <summary>
''' Ties an ImageObject to where it sits in a PDF: its resource name, page index, a DoIndex
''' position, and six values MatrixA to MatrixF. Each property is a plain read-write wrapper over
''' its backing field, with no validation and no defaults beyond zero or Nothing.
''' </summary>
Public Class ImportedPdfImage
    Private _Image As ImageObject
    Public Property Image As ImageObject
        Get
            Return _Image
        End Get
        Set(ByVal value As ImageObject)
            _Image = value
        End Set
    End Property

    Private _ResourceName As String
    Public Property ResourceName As String
        Get
            Return _ResourceName
        End Get
        Set(ByVal value As String)
            _ResourceName = value
        End Set
    End Property

    ''' <summary>
    ''' No range check is made here, so the caller that fills the object decides what the index
    ''' counts from.
    ''' </summary>
    Private _PageIndex As Integer
    Public Property PageIndex As Integer
        Get
            Return _PageIndex
        End Get
        Set(ByVal value As Integer)
            _PageIndex = value
        End Set
    End Property

    Private _DoIndex As Integer
    Public Property DoIndex As Integer
        Get
            Return _DoIndex
        End Get
        Set(ByVal value As Integer)
            _DoIndex = value
        End Set
    End Property

    ''' <summary>
    ''' The six Matrix values are set one at a time, so nothing here keeps them consistent with each
    ''' other or with Image.
    ''' </summary>
    Private _MatrixA As Single
    Public Property MatrixA As Single
        Get
            Return _MatrixA
        End Get
        Set(ByVal value As Single)
            _MatrixA = value
        End Set
    End Property

    Private _MatrixB As Single
    Public Property MatrixB As Single
        Get
            Return _MatrixB
        End Get
        Set(ByVal value As Single)
            _MatrixB = value
        End Set
    End Property

    Private _MatrixC As Single
    Public Property MatrixC As Single
        Get
            Return _MatrixC
        End Get
        Set(ByVal value As Single)
            _MatrixC = value
        End Set
    End Property

    Private _MatrixD As Single
    Public Property MatrixD As Single
        Get
            Return _MatrixD
        End Get
        Set(ByVal value As Single)
            _MatrixD = value
        End Set
    End Property

    Private _MatrixE As Single
    Public Property MatrixE As Single
        Get
            Return _MatrixE
        End Get
        Set(ByVal value As Single)
            _MatrixE = value
        End Set
    End Property

    Private _MatrixF As Single
    Public Property MatrixF As Single
        Get
            Return _MatrixF
        End Get
        Set(ByVal value As Single)
            _MatrixF = value
        End Set
    End Property
End Class

''' <summary>
''' Identifies one annotation by the same page and position pair that PdfCommentReader.MakeKey joins
''' into a key. Both values default to 0, so an unset instance looks like pair 0,0.
''' </summary>
Public Class ImportedPdfAnnotation
    Private _PageIndex As Integer
    Public Property PageIndex As Integer
        Get
            Return _PageIndex
        End Get
        Set(ByVal value As Integer)
            _PageIndex = value
        End Set
    End Property

    Private _AnnotationIndex As Integer
    Public Property AnnotationIndex As Integer
        Get
            Return _AnnotationIndex
        End Get
        Set(ByVal value As Integer)
            _AnnotationIndex = value
        End Set
    End Property
End Class

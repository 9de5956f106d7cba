''' <summary>
''' Abstracte PDF rendering engine. Abstractie wordt gebruik omdat het later
''' makkkkkkelijk vervangen kan worden met een echt polished eigen renderer later
''' </summary>
Public Interface IPdfRenderer
    Inherits IDisposable

    ''' <summary>Open the PDF file. Returns True on success.</summary>
    Function Open(filePath As String) As Boolean

    ''' <summary>Close the currently open document.</summary>
    Sub Close()

    ''' <summary>
    ''' Open reports failure by returning False, so callers check its result or IsOpen before
    ''' reading pages.
    ''' </summary>
    ReadOnly Property IsOpen As Boolean
    ''' <summary>
    ''' Page indices given to GetPageSize and RenderPage are meant to lie below PageCount.
    ''' </summary>
    ReadOnly Property PageCount As Integer

    ''' <summary>Get the page dimensions in PDF points (1 point = 1/72 inch).</summary>
    Function GetPageSize(pageIndex As Integer) As SizeF

    ''' <summary>Render a page to a Bitmap at the requested zoom factor.</summary>
    Function RenderPage(pageIndex As Integer, zoomFactor As Single) As Bitmap
End Interface

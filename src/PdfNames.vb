Imports iTextSharp.text.pdf

''' <summary>
''' PDF names for optional content (layers), outlines and destinations, as read and written by
''' the navigation panel.
''' </summary>
Module PdfNames
    ''' <summary>
    ''' Module fields are shared, so each name object is built once and reused; OCProperties is the
    ''' catalog key whose OCGs array lists the layers and whose D entry holds the default
    ''' configuration.
    ''' </summary>
    Public ReadOnly NameOCProperties As New PdfName("OCProperties")
    Public ReadOnly NameOCGs As New PdfName("OCGs")
    Public ReadOnly NameD As New PdfName("D")
    ''' <summary>
    ''' BaseState, set to ON or OFF, gives the starting visibility of layers.
    ''' </summary>
    Public ReadOnly NameBaseState As New PdfName("BaseState")
    Public ReadOnly NameOff As New PdfName("OFF")
    Public ReadOnly NameOn As New PdfName("ON")
    Public ReadOnly NameOrder As New PdfName("Order")
    Public ReadOnly NameUsage As New PdfName("Usage")
    Public ReadOnly NameView As New PdfName("View")
    Public ReadOnly NameViewState As New PdfName("ViewState")
    Public ReadOnly NameEvent As New PdfName("Event")
    ''' <summary>
    ''' S holds an action's type, such as GoTo.
    ''' </summary>
    Public ReadOnly NameS As New PdfName("S")
    Public ReadOnly NameGoTo As New PdfName("GoTo")
    Public ReadOnly NameFitH As New PdfName("FitH")
    Public ReadOnly NameFitBH As New PdfName("FitBH")
    Public ReadOnly NameDests As New PdfName("Dests")
    Public ReadOnly NameName As New PdfName("Name")
    Public ReadOnly NameAS As New PdfName("AS")
End Module

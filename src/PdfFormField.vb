''' <summary>
''' A single selectable choice on a Combo or List widget. DisplayText is what
''' the user sees; ExportValue is what the field stores.
''' </summary>
Public Class PdfFormOption
    Public Property ExportValue As String = ""
    Public Property DisplayText As String = ""
End Class

''' <summary>
''' Represents a single form field together with all of its visual instances
''' (widgets). The same field may appear on multiple pages with multiple
''' rectangles.
''' </summary>
Public Class PdfFormField
    Public Property Name As String = ""
    Public Property FieldType As PdfFormFieldType = PdfFormFieldType.Text
    Public Property Value As String = ""
    ''' <summary>
    ''' OriginalValue is the baseline for IsChanged; Value drifts from it as the user edits.
    ''' </summary>
    Public Property OriginalValue As String = ""
    Public Property IsReadOnly As Boolean = False
    Public Property IsMultiline As Boolean = False
    Public Property IsPassword As Boolean = False
    Public Property MaxLength As Integer = 0
    Public Property FontSize As Single = 0
    Public Property Alignment As Integer = 0

    ''' <summary>
    ''' Read-only only blocks replacing the lists; options and widgets are still added to the same
    ''' instances.
    ''' </summary>
    Public ReadOnly Property Options As New List(Of PdfFormOption)()
    Public ReadOnly Property Widgets As New List(Of PdfFormWidget)()

    ''' <summary>
    ''' The comparison is ordinal, so "yes" versus "Yes" counts as a change, and so does Nothing
    ''' versus an empty string.
    ''' </summary>
    Public ReadOnly Property IsChanged As Boolean
        Get
            Return Not String.Equals(Value, OriginalValue, StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>
    ''' The value resolved to display text — Combo/List store an export value
    ''' (e.g. "D") while showing a longer label (e.g. "Divorced"). Falls
    ''' back to the raw value; matched case-sensitively against Options.
    ''' </summary>
    Public Function GetDisplayValue() As String
        ' Only Combo and List fields map through Options; every other type returns the raw value.
        ' With duplicate export values, the first match wins.
        If FieldType = PdfFormFieldType.Combo OrElse
           FieldType = PdfFormFieldType.List Then
            For Each opt In Options
                If String.Equals(opt.ExportValue, Value,
                                 StringComparison.Ordinal) Then
                    Return opt.DisplayText
                End If
            Next
        End If
        ' A Nothing value comes back as an empty string.
        Return If(Value, "")
    End Function
End Class

''' <summary>
''' One visual form widget belonging to a form field, tied to a page and a
''' rectangle in PDF point space.
''' </summary>
Public Class PdfFormWidget
    Public Property Field As PdfFormField
    Public Property PageIndex As Integer

    ' Rect in PDF point space.
    Public Property VisualRect As System.Drawing.RectangleF

    ' For checkbox / radio groups: the export value that means "checked",
    ' e.g. "Man" or "On". Empty when not applicable.
    Public Property OnState As String = ""

    Public Property HasAppearance As Boolean = True

    Public Property TabIndex As Integer

    Public ReadOnly Property IsOn As Boolean
        Get
            ' An empty OnState never counts as on, even when the field value is also empty.
            Return Field IsNot Nothing AndAlso
                   OnState <> "" AndAlso
                   String.Equals(Field.Value, OnState, StringComparison.Ordinal)
        End Get
    End Property
End Class

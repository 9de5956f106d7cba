' Lists five PDF form field kinds; an unset value defaults to Text, which is zero.
Imports TorteNix.ZalviVio

Public Enum PdfFormFieldType
    Text
    CheckBox
    Radio
    Combo
    List
End Enum

' Declares the form's private set of editor tool modes, covering selection, annotation,
' measurement, redaction and calibration.
Option Strict On
Imports System.IO.Compression
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter
    Private Enum EditorTool
        ''' <summary>
        ''' Select is bracketed because it is a keyword; as member zero, it is any unassigned
        ''' EditorTool's default.
        ''' </summary>
        [Select]
        Pan
        Note
        Text
        Line
        Arrow
        Rectangle
        Image
        Ink
        SelectText
        StickyNote
        Stamp
        Dimension
        MeasureLength
        MeasureArea
        MeasureRadius
        MeasureDiameter
        MeasureAngle
        MeasureCount
        Circle
        Redact
        Calibrate
    End Enum


End Class

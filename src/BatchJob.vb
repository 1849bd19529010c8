' Holds the settings of one queued job as plain properties, with defaults for the format, the two
' adjustments, the engine flag and the status, and turns its style flags and fields into a
' one-line text summary.
Imports System.Drawing

Public Class BatchJob
    Public Property FontName As String
    Public Property FontFamilyObj As FontFamily
    Public Property Style As FontStyle
    Public Property StartCodepoint As Integer
    Public Property EndCodepoint As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Threshold As Integer
    Public Property AutoCenter As Boolean
    Public Property PadLeft As Integer
    Public Property PadRight As Integer
    Public Property PadTop As Integer
    Public Property PadBottom As Integer
    Public Property Slot As Integer
    Public Property Format As String = "SND"
    Public Property WeightAdjust As Integer = 0
    Public Property TrackingAdjust As Integer = 0
    Public Property UseOldBdfEngine As Boolean = False
    Public Property Status As String = "Queued"

    Public Function StyleName() As String
        ' Bold and Italic are bit flags, so each is tested with a mask, and any other bits such as
        ' Underline are ignored.
        Dim isBold = (Style And FontStyle.Bold) <> 0
        Dim isItalic = (Style And FontStyle.Italic) <> 0
        If isBold AndAlso isItalic Then
            Return "Bold+Italic"
        ElseIf isBold Then
            Return "Bold"
        ElseIf isItalic Then
            Return "Italic"
        Else
            Return "Regular"
        End If
    End Function

    Public Overrides Function ToString() As String
        ' A negative Slot shows as "(auto)", while zero or above shows as F plus the number, so 3
        ' gives "F3".
        Dim slotStr = If(Slot >= 0, "F" & Slot, "(auto)")
        Return $"{slotStr} | [{Format}] {FontName} {StyleName()} | {Width}x{Height} | {StartCodepoint}-{EndCodepoint} | {Status}"
    End Function
End Class

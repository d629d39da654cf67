' Stand-in for Microsoft.WindowsCE.Forms (.NET Compact Framework): the LogFont class and its enums.
' LogFont keeps the fields of a Win32 LOGFONT in their order and sizes, so that
' System.Drawing.Font.FromLogFont can marshal it on the desktop and under Mono.
Imports System.Runtime.InteropServices

Namespace Microsoft.WindowsCE.Forms

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Class LogFont
        Public Height As Integer
        Public Width As Integer
        Public Escapement As Integer
        Public Orientation As Integer
        Public Weight As LogFontWeight
        Public Italic As Byte
        Public Underline As Byte
        Public StrikeOut As Byte
        Public CharSet As LogFontCharSet
        Public OutPrecision As LogFontPrecision
        Public ClipPrecision As LogFontClipPrecision
        Public Quality As LogFontQuality
        Public PitchAndFamily As LogFontPitchAndFamily
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public FaceName As String
    End Class

    Public Enum LogFontWeight As Integer
        Normal = 400
        Regular = 400
        Bold = 700
    End Enum

    Public Enum LogFontCharSet As Byte
        [Default] = 1
    End Enum

    Public Enum LogFontPrecision As Byte
        [Default] = 0
    End Enum

    Public Enum LogFontClipPrecision As Byte
        [Default] = 0
    End Enum

    Public Enum LogFontQuality As Byte
        ClearType = 5
    End Enum

    Public Enum LogFontPitchAndFamily As Byte
        [Default] = 0
    End Enum

End Namespace

''' <summary>
''' Declares gdi32.dll entry points to create rectangular and rounded-rectangle regions, combine two
''' regions into a destination region, select an object into a device context and delete a GDI
''' object. The RGN_ constants are the modes CombineRgn takes in nCombineMode: intersection, union,
''' exclusive-or, difference and copy.
''' </summary>
Public Class GDI32Wrappers
    Public Const RGN_AND = 1
    Public Const RGN_COPY = 5
    Public Const RGN_OR = 2
    Public Const RGN_XOR = 3
    Public Const RGN_DIFF = 4

    Declare Function CreateRectRgn Lib "gdi32.dll" (ByVal X1 As Integer, _
    ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    Declare Function CreateRoundRectRgn Lib "gdi32.dll" (ByVal X1 As Integer, _
    ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, _
    ByVal EllipseWidth As Integer, ByVal EllipseHeight As Integer) As Integer
    Declare Function SelectObject Lib "gdi32.dll" (ByVal hdc As IntPtr, _
    ByVal hObject As IntPtr) As IntPtr
    Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As IntPtr
    Public Declare Function CombineRgn Lib "gdi32.dll" (ByVal hDestRgn As IntPtr, _
     ByVal hSrcRgn1 As IntPtr, ByVal hSrcRgn2 As IntPtr, _
     ByVal nCombineMode As Integer) As Integer
End Class

Imports System.Runtime.InteropServices

''' <summary>
''' The gdi32 functions that the scroller and the level meters blit their bitmaps with.
''' </summary>
Public Class GDI
    ''' <summary>
    ''' Raster operation codes passed as BitBlt's last argument.
    ''' </summary>
    Public Enum TernaryRasterOperations As UInteger
        ''' <summary>
        ''' Copies the source rectangle onto the destination unchanged.
        ''' </summary>
        SRCCOPY = &HCC0020
    End Enum

    ''' <summary>
    ''' Creates a memory device context like hdc; free it with DeleteDC.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Public Shared Function CreateCompatibleDC(hdc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Public Shared Function SelectObject(hdc As IntPtr, hgdiobj As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Copies nWidth by nHeight pixels from (nXSrc, nYSrc) in hdcSrc to (nXDest, nYDest) in hdc.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Public Shared Function BitBlt(hdc As IntPtr, nXDest As Integer, nYDest As Integer, nWidth As Integer, nHeight As Integer, hdcSrc As IntPtr, nXSrc As Integer, nYSrc As Integer, dwRop As TernaryRasterOperations) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Public Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Public Shared Function DeleteDC(hdc As IntPtr) As Boolean
    End Function
End Class

' A plain value type holding two integers: a pixel count and a miles-per-pixel count.
Option Strict On
Option Explicit On

Imports System.Windows.Forms


Public Structure FMPScale
    Dim PixelCount As Integer
    Dim MilesPerPixelCount As Integer
End Structure

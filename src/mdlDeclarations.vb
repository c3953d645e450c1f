' Holds the program-wide state that the other modules share as module-level fields: the main view
' model, the pump list, the per-pump rate curves, the speed curves, the axis maxima and the pump
' colours. It also has a helper that measures text.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls

Module mdlDeclarations

    Public mainVM As New clsMainVM
    Public flDemoMode As Boolean = True
    ''' <summary>
    ''' Declared without a size, so it is Nothing until assigned. mdlIO indexes it from 0 to
    ''' pump.Count - 1, so it must hold one list per pump before any save or load.
    ''' </summary>
    Public pumpRatePts() As List(Of Point)
    Public leftYscaleMax As Single = 10.0
    Public rightYscaleMax As Single = 5.0
    Public pump As New List(Of clsPump)
    Public RLC As New clsRLC
    Public TaltezoInstr As New clsTaltezoInstrument
    Public gradientView As New clsGradView
    Public PumpColor() As Brush = {Brushes.Red, Brushes.Green, Brushes.Blue, Brushes.Purple}
    Public pumpCol(,) As Byte = {{0, 248}, {0, 4}, {31, 0}, {16, 128}}

    Public speedPts As New List(Of clsSpeedTimePoint)
    ''' <summary>
    ''' mdlIO writes this list to RLC Speed.txt and appends to it when loading.
    ''' </summary>
    Public speedPosPts As New List(Of Point)

    ''' <summary>
    ''' Builds FormattedText from the TextBlock's font family, style, weight, stretch and size,
    ''' using the current culture and a pixelsPerDip of 1. It returns the width and height that
    ''' candidate would take when drawn in that font.
    ''' </summary>
    Function MeasureString(candidate As String, txt As TextBlock) As Size
        Dim formattedText As New System.Windows.Media.FormattedText(candidate, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                    New System.Windows.Media.Typeface(txt.FontFamily, txt.FontStyle, txt.FontWeight, txt.FontStretch), txt.FontSize, Brushes.Black, New System.Windows.Media.NumberSubstitution(), 1)

        Return New Size(formattedText.Width, formattedText.Height)
    End Function

End Module

Public Class clsSpeedTimePoint
    Public ElapMs As Double
    Public speed As Single
End Class

Public Enum eState
    Stopped
    MovingRIGHT
    MovingLEFT
    StoppedRight
    StoppedLeft
End Enum

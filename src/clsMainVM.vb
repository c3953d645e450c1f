' Holds the bindable state of a chart view and draws its axes and plot onto four WPF canvases.
' Setters raise PropertyChanged so bound controls update. The speed and length setters also
' recompute the gradient duration, and redraw the gradient when one is active. Each draw method
' clears its canvas and rebuilds it from ActualWidth and ActualHeight, so output is only
' meaningful after layout has sized the canvases. The x axis spans 0 to 300 mm, and the plot
' shares leftYscaleMax and rightYscaleMax with the side scales so its lines match their ticks.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Public Class clsMainVM
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed must match the public property exactly, or bound controls will not refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _RLCsetSpeed As Double = 0
    Public Property RLCsetSpeed As Double
        Get
            Return _RLCsetSpeed
        End Get
        Set(ByVal value As Double)
            _RLCsetSpeed = value
            ' Speeds above 10 switch the left axis to a 0 to 20 range: 12 gives a maximum of 20,
            ' while exactly 10 keeps 10.
            If value > 10 Then
                leftYscaleMax = 20
            Else
                leftYscaleMax = 10
            End If
            ' Only the left scale is redrawn here. drawCnvsGraph also divides by leftYscaleMax, so
            ' the plot needs redrawing separately to match a changed maximum.
            drawLeftYscale()
            NotifyPropertyChanged("RLCsetSpeed")
            RLC.setSpeed(RLCsetSpeed)
            ' The gradient duration depends on speed, so it is recomputed on every set. The
            ' gradient itself is redrawn only when isGradient is true.
            gradientView.calcGradientDuration()
            If gradientView.isGradient Then
                gradientView.RedrawGradient()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 280, inside the 0 to 300 mm range used by every x axis here.
    ''' </summary>
    Private _gradLen As Double = 280
    Public Property gradLen As Double
        Get
            Return _gradLen
        End Get
        Set(ByVal value As Double)
            _gradLen = value
            NotifyPropertyChanged("gradLen")
            gradientView.calcGradientDuration()
            If gradientView.isGradient Then
                gradientView.RedrawGradient()
            End If
        End Set
    End Property

    Private _gradVisibility As Visibility = Visibility.Collapsed
    Public Property gradVisibility As Visibility
        Get
            Return _gradVisibility
        End Get
        Set(ByVal value As Visibility)
            _gradVisibility = value
            NotifyPropertyChanged("gradVisibility")
        End Set
    End Property

    Private _pumpVisibility As Visibility = Visibility.Collapsed
    Public Property pumpVisibility As Visibility
        Get
            Return _pumpVisibility
        End Get
        Set(value As Visibility)
            _pumpVisibility = value
            NotifyPropertyChanged("pumpVisibility")
        End Set
    End Property

    Private _RLCvisibility As Visibility = Visibility.Visible
    Public Property RLCvisibility As Visibility
        Get
            Return _RLCvisibility
        End Get
        Set(ByVal value As Visibility)
            _RLCvisibility = value
            NotifyPropertyChanged("RLCvisibility")
        End Set
    End Property

    Private _txtNotes As String
    Public Property txtNotes As String
        Get
            Return _txtNotes
        End Get
        Set(value As String)
            _txtNotes = value
            NotifyPropertyChanged("txtNotes")
        End Set
    End Property


    ''' <summary>
    ''' The draw methods fill these canvases. They must be in the visual tree and laid out, or
    ''' ActualWidth and ActualHeight are zero and everything collapses to the origin.
    ''' </summary>
    Public cnvsRightScale As New Canvas
    Public cnvsLeftscale As New Canvas
    Public cnvsBottomScale As New Canvas
    Public cnvsGraph As New Canvas

    Public Sub drawXscale()
        'draw bottom canvas, called from codebehind
        Dim line As Line
        cnvsBottomScale.Children.Clear()
        For xval As Integer = 0 To 300 Step 25
            ' Leaves a 50 pixel margin at each end. For example, width 700 leaves 600 usable, so
            ' xval 150 lands at 50 + 150 * 600 / 300 = 350.
            Dim xpos As Double = 50 + xval * (cnvsBottomScale.ActualWidth - 100) / 300
            line = New Line With {.Stroke = Brushes.Gray, .StrokeThickness = 1, .X1 = xpos, .Y1 = 0, .X2 = xpos, .Y2 = 5}
            cnvsBottomScale.Children.Add(line)
            ' The integer is converted implicitly to the label text.
            Dim txt As New TextBlock With {.Text = xval, .Foreground = Brushes.Gray}
            cnvsBottomScale.Children.Add(txt)
            ' Centres the label under its tick using the measured width.
            Canvas.SetLeft(txt, xpos - textBlockSize(txt).Width / 2)
            Canvas.SetTop(txt, 5)
        Next
        Dim text As New TextBlock With {.Text = "Length (mm)", .FontSize = 16, .FontWeight = FontWeights.Bold}
        cnvsBottomScale.Children.Add(text)
        Canvas.SetLeft(text, cnvsBottomScale.ActualWidth / 2 - textBlockSize(text).Width / 2)
        Canvas.SetTop(text, 20)
    End Sub

    Public Sub drawLeftYscale()
        'draw left hand side speed scale, called from code behind
        cnvsLeftscale.Children.Clear()
        ' One tick per whole unit, including both ends, so a maximum of 20 gives 21 ticks.
        For yval As Integer = 0 To CInt(leftYscaleMax)
            ' Canvas y grows downward, so values are subtracted from the height. With height 400
            ' and maximum 20, yval 5 sits at 400 - 100 = 300.
            Dim ypos As Double = cnvsLeftscale.ActualHeight - yval * cnvsLeftscale.ActualHeight / leftYscaleMax
            Dim line As Line = New Line With {.Stroke = Brushes.Gray, .StrokeThickness = 1, .X1 = cnvsLeftscale.ActualWidth - 5, .Y1 = ypos, .X2 = cnvsLeftscale.ActualWidth, .Y2 = ypos}
            cnvsLeftscale.Children.Add(line)
            Dim txt As New TextBlock With {.Text = yval, .Foreground = Brushes.Gray}
            cnvsLeftscale.Children.Add(txt)
            Canvas.SetLeft(txt, cnvsLeftscale.ActualWidth - 5 - textBlockSize(txt).Width)
            Canvas.SetTop(txt, ypos - textBlockSize(txt).Height / 2)
        Next
        Dim text As New TextBlock With {.Text = "Speed (mm/sec)", .FontSize = 16, .FontWeight = FontWeights.Bold}
        ' Rotating -90 degrees about the top-left corner makes the text read upward from its top
        ' coordinate. The unrotated width therefore becomes its vertical extent, so top is set
        ' half a width below the centre.
        text.RenderTransform = New RotateTransform(-90)
        Canvas.SetLeft(text, 0)
        Canvas.SetTop(text, cnvsLeftscale.ActualHeight / 2 + textBlockSize(text).Width / 2)
        cnvsLeftscale.Children.Add(text)
        Dim yPosLabel As Double = cnvsLeftscale.ActualHeight / 2 - textBlockSize(text).Width / 2
        ' A purple key line sits just above the rotated label, matching the purple speed polyline
        ' in drawCnvsGraph.
        Dim line2 As Line = New Line With {.Stroke = Brushes.Purple, .StrokeThickness = 1, .X1 = 15, .Y1 = yPosLabel - 10, .X2 = 15, .Y2 = yPosLabel - 40}
        cnvsLeftscale.Children.Add(line2)

    End Sub

    Public Sub drawRightYscale()
        'draw RHS Pump speed scale
        cnvsRightScale.Children.Clear()
        ' Uses the same tick scheme as the left scale, with rightYscaleMax and ticks on the
        ' canvas's left edge.
        For yval As Integer = 0 To CInt(rightYscaleMax)
            Dim ypos As Double = cnvsRightScale.ActualHeight - yval * cnvsRightScale.ActualHeight / rightYscaleMax
            Dim line As Line = New Line With {.Stroke = Brushes.Gray, .StrokeThickness = 1, .X1 = 0, .Y1 = ypos, .X2 = 5, .Y2 = ypos}
            cnvsRightScale.Children.Add(line)
            Dim txt As New TextBlock With {.Text = yval, .Foreground = Brushes.Gray}
            cnvsRightScale.Children.Add(txt)
            Canvas.SetLeft(txt, 5)
            Canvas.SetTop(txt, ypos - textBlockSize(txt).Height / 2)
        Next
        Dim text As New TextBlock With {.Text = "Rate (mL/min)", .FontSize = 16, .FontWeight = FontWeights.Bold}
        text.RenderTransform = New RotateTransform(-90)
        Canvas.SetLeft(text, 15)
        Canvas.SetTop(text, cnvsRightScale.ActualHeight / 2 + textBlockSize(text).Width / 2)
        cnvsRightScale.Children.Add(text)
        Dim yPosLabel As Double = cnvsRightScale.ActualHeight / 2 - textBlockSize(text).Width / 2
        ' Draws one coloured key line per pump, spaced 4 pixels apart, above the rate label.
        For i As Integer = 0 To pump.Count - 1
            Dim line2 As Line = New Line With {.Stroke = pump(i).pumpColor, .X1 = 25 + i * 4, .Y1 = yPosLabel - 10, .X2 = 25 + i * 4, .Y2 = yPosLabel - 40}
            cnvsRightScale.Children.Add(line2)
        Next

    End Sub
    Public Sub drawCnvsGraph()
        'draw canvas containing speed and pump data
        cnvsGraph.Children.Clear()
        Dim polyline As New Polyline With {.Stroke = Brushes.Purple, .StrokeThickness = 1}
        For inc = 0 To speedPosPts.Count - 1
            ' Maps x over the canvas's full width with no margin, and y against leftYscaleMax.
            Dim xpos As Double = cnvsGraph.ActualWidth * speedPosPts(inc).X / 300
            Dim ypos As Double = cnvsGraph.ActualHeight - cnvsGraph.ActualHeight * speedPosPts(inc).Y / leftYscaleMax
            polyline.Points.Add(New Point(xpos, ypos))
        Next
        cnvsGraph.Children.Add(polyline)
        For i As Integer = 0 To pump.Count - 1
            Dim polyline2 As New Polyline With {.Stroke = PumpColor(i), .StrokeThickness = 1}
            ' A pump whose point list is Nothing gets no polyline.
            If pumpRatePts(i) IsNot Nothing Then
                For inc = 0 To pumpRatePts(i).Count - 1
                    Dim pt As Point = pumpRatePts(i).ElementAt(inc)
                    ' Computed as Single, then widened to Double when the Point is built.
                    Dim xpos As Single = cnvsGraph.ActualWidth * pt.X / 300
                    Dim ypos As Single = cnvsGraph.ActualHeight - cnvsGraph.ActualHeight * pt.Y / rightYscaleMax
                    polyline2.Points.Add(New Point(xpos, ypos))
                Next
                cnvsGraph.Children.Add(polyline2)
            End If
        Next
    End Sub
    Private Function textBlockSize(ByVal tBlock As TextBlock) As Size
        'to calculate size in pixels of text
        Dim tSize As New Size(Double.PositiveInfinity, Double.PositiveInfinity)
        tBlock.Measure(tSize)
        Return tBlock.DesiredSize
    End Function

End Class

' Draws a rate-versus-position chart for every pump in `pump` on three canvases and keeps the
' gradient settings bindable through `PropertyChanged`. `RedrawGradient` calls `redrawXscale`,
' then `redrawYscale`, then plots each pump. The y-scale call also sets `yScaleMax`, which the
' plotting then divides by, so this order must hold. Changing `gradientDuration`, `timeElapsed` or
' `isGradient` triggers a redraw. The duration and gradient rates are also pushed to each pump.
' All three canvases must be assigned before any of these setters runs.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class clsGradView
    Implements INotifyPropertyChanged ' Interface: notify, when a property is changed.


    ''' <summary>
    ''' Held in minutes. The setter converts it to seconds for the pumps and raises it to at least
    ''' 0.1.
    ''' </summary>
    Private _gradientDuration As Double = 5
    Private _canChangeToGradient As Boolean = True
    Private _canChangeDuration As Boolean = True

    ''' <summary>
    ''' These are supplied from outside through their properties. Every redraw reads their
    ''' `ActualWidth` and `ActualHeight`, so their sizes set the drawing scale.
    ''' </summary>
    Private _cnvsGradient, _cnvsXscale, _cnvsYscale As Canvas
    Private _timeElapsed As Double
    Private _isGradient As Boolean
    Private _maxRate As Double
    ''' <summary>
    ''' Set only by `redrawYscale` and stays 0 until it first runs. Plotted y values divide by it.
    ''' </summary>
    Private yScaleMax As Double

    Public Property gradientDuration As Double
        Get
            Return _gradientDuration
        End Get
        Set(value As Double)
            _gradientDuration = value
            If _gradientDuration < 0.1 Then _gradientDuration = 0.1

            ' Every pump gets the new length in seconds; 2.5 min is sent as 150.
            For Each Pmp In pump
                Pmp.setGradientTime(_gradientDuration * 60) ' min to sec to update the max time needed
            Next

            NotifyPropertyChanged("gradientDuration")
            RedrawGradient()
        End Set
    End Property
    Public Property canChangeToGradient As Boolean
        Get
            Return _canChangeToGradient
        End Get
        Set(value As Boolean)
            _canChangeToGradient = value
            NotifyPropertyChanged("canChangeToGradient")
        End Set
    End Property
    Public Property canChangeDuration As Boolean
        Get
            Return _canChangeDuration
        End Get
        Set(value As Boolean)
            _canChangeDuration = value
            NotifyPropertyChanged("canChangeDuration")
        End Set
    End Property
    Public Property cnvsGradient As Canvas
        Get
            Return _cnvsGradient
        End Get
        Set(value As Canvas)
            _cnvsGradient = value
        End Set
    End Property
    Public Property cnvsXscale As Canvas
        Get
            Return _cnvsXscale
        End Get
        Set(value As Canvas)
            _cnvsXscale = value
        End Set
    End Property
    Public Property cnvsYscale As Canvas
        Get
            Return _cnvsYscale
        End Get
        Set(value As Canvas)
            _cnvsYscale = value
        End Set
    End Property
    ''' <summary>
    ''' The position of the vertical time marker, drawn as a fraction of `mainVM.gradLen`.
    ''' </summary>
    Public Property timeElapsed As Double
        Get
            Return _timeElapsed
        End Get
        Set(value As Double)
            _timeElapsed = value
            RedrawGradient()
        End Set
    End Property
    Public Property isGradient As Boolean
        Get
            Return _isGradient
        End Get
        Set(value As Boolean)
            _isGradient = value

            ' Gradient mode is refused while the speed is 0, because `calcGradientDuration` could
            ' not divide by it. In that case the flag is reset and a warning is shown.
            If value Then
                If mainVM.RLCsetSpeed = 0 Then
                    _isGradient = False
                    MessageBox.Show("The RLC speed must be >0", "Warning")
                Else
                    mainVM.gradVisibility = Visibility.Visible
                    ' Runs before the pump loop so that `gradientDuration * 60` sent below is
                    ' already the new value. Its setter also redraws and sends the time to every
                    ' pump.
                    calcGradientDuration()
                    _isGradient = value

                    For Each pmp In pump
                        ' Pumps flagged `isOldPumpType` are left without gradient rates or time.
                        If Not (pmp.isOldPumpType) Then
                            pmp.setGradientRate1(pmp.rate1)
                            pmp.setGradientRate2(pmp.rate2)
                            pmp.setGradientTime(gradientDuration * 60)
                        End If
                    Next
                    gradientView.RedrawGradient()
                End If
            Else
                mainVM.gradVisibility = Visibility.Collapsed
            End If
            NotifyPropertyChanged("isGradient")
        End Set
    End Property
    Public Property maxRate As Double
        Get
            Return _maxRate
        End Get
        Set(value As Double)
            _maxRate = value
        End Set

    End Property


    Public Sub RedrawGradient()

        redrawXscale()
        redrawYscale()
        cnvsGradient.Children.Clear()

        ' `calcMaxRuntime` runs even for pumps that are skipped next, so `maxRunTime` is refreshed
        ' before the comparison below.
        For Each pmp In pump
            pmp.calcMaxRuntime()

            If (pmp.rate1 = 0 And pmp.rate2 = 0) Then Continue For

            ' Maps a rate to canvas y with 0 at the bottom and `yScaleMax` at the top. For
            ' example, 2.5 on a scale of 5 with a 200 px height gives y = 100.
            Dim y0 As Double = cnvsGradient.ActualHeight * (1 - pmp.rate1 / yScaleMax)
            Dim y1 As Double = cnvsGradient.ActualHeight * (1 - pmp.rate2 / yScaleMax)
            Dim x As Double = cnvsGradient.ActualWidth

            ' The syringe empties before the gradient ends, so the line breaks at that point. For
            ' example, rates 2 to 4 over 10 min with `maxRunTime` 5 gives ratio 0.5, rate3 = 3,
            ' and x3 at half the width.
            If pmp.maxRunTime < gradientDuration Then
                Dim x3 As Double = cnvsGradient.ActualWidth * pmp.maxRunTime / gradientDuration
                Dim ratio As Double = pmp.maxRunTime / gradientDuration
                Dim rate3 As Double = pmp.rate1 * (1 - ratio) + pmp.rate2 * ratio

                Dim y3 As Double = cnvsGradient.ActualHeight * (1 - rate3 / yScaleMax)

                ' draw first line
                Dim l As New Line With {
                    .Stroke = PumpColor(pmp.Index),
                    .StrokeThickness = 1,
                    .X1 = 0,
                    .Y1 = y0,
                    .X2 = x3,
                    .Y2 = y3
                }
                cnvsGradient.Children.Add(l)

                ' draw second dashed line
                Dim dcol As New DoubleCollection
                ' A dash array of 5, 5 gives equal dashes and gaps, marking the part after the
                ' syringe is empty.
                dcol.Add(5)
                dcol.Add(5)

                l = New Line With {
                    .Stroke = PumpColor(pmp.Index),
                    .StrokeThickness = 1,
                    .X1 = x3,
                    .Y1 = y3,
                    .X2 = x,
                    .Y2 = y1,
                    .StrokeDashArray = dcol
                }
                cnvsGradient.Children.Add(l)

                ' add symbol to indicate max volume reached
                Dim c = New Ellipse
                c.Stroke = Brushes.Gray
                c.StrokeThickness = 1
                c.Width = 15
                c.Height = 15
                c.Fill = Brushes.LightGray
                cnvsGradient.Children.Add(c)
                ' Offsets of half the 15 px size center the circle on the break point.
                Canvas.SetLeft(c, x3 - 7.5)
                Canvas.SetTop(c, y3 - 7.5)

                Dim txt As New TextBlock
                txt.Foreground = Brushes.Black
                txt.Text = "!"
                txt.FontWeight = FontWeights.Bold
                cnvsGradient.Children.Add(txt)
                ' The "!" is centered on the same point using its measured text size.
                Canvas.SetLeft(txt, x3 - MeasureString("!", txt).Width / 2)
                Canvas.SetTop(txt, y3 - MeasureString("!", txt).Height / 2)

            Else
                ' draw only one continuous line

                Dim l As New Line With {
                    .Stroke = PumpColor(pmp.Index),
                    .StrokeThickness = 1,
                    .X1 = 0,
                    .Y1 = y0,
                    .X2 = x,
                    .Y2 = y1
                }
                cnvsGradient.Children.Add(l)
            End If
        Next


        ' No guard is applied here, so this needs `mainVM.gradLen` to be nonzero.
        Dim lineX As Double = cnvsGradient.ActualWidth * timeElapsed / mainVM.gradLen
        Dim timeLine As New Line With {
            .Stroke = Brushes.Gray,
            .StrokeThickness = 0.5,
            .X1 = lineX,
            .Y1 = 0,
            .X2 = lineX,
            .Y2 = cnvsGradient.ActualHeight
        }
        cnvsGradient.Children.Add(timeLine)
    End Sub


    Public Sub redrawXscale()

        cnvsXscale.Children.Clear()

        Dim XscaleTitle As New TextBlock With {
            .Text = "Length (mm)",
            .FontWeight = FontWeights.Bold,
            .FontSize = 16
        }
        cnvsXscale.Children.Add(XscaleTitle)
        Canvas.SetBottom(XscaleTitle, 0)
        ' Centered under the gradient canvas, not the scale canvas, so the title lines up with the
        ' plot.
        Canvas.SetLeft(XscaleTitle, cnvsGradient.ActualWidth / 2 - MeasureString(XscaleTitle.Text, XscaleTitle).Width / 2)

        ' Ticks every 20 units from 0; a `gradLen` of 130 gives ticks at 0 through 120, which is 7
        ' ticks.
        For a As Integer = 0 To CInt(mainVM.gradLen) Step 20

            Dim x As Double = cnvsGradient.ActualWidth * a / mainVM.gradLen
            Dim tick As New Line With {
                .Stroke = Brushes.Gray,
                .StrokeThickness = 1,
                .X1 = x,
                .Y1 = 0,
                .X2 = x,
                .Y2 = 3
            }
            cnvsXscale.Children.Add(tick)

            Dim txt As New TextBlock With {
                .Text = a.ToString,
                .Foreground = Brushes.Gray
            }
            Canvas.SetLeft(txt, x - MeasureString(txt.Text, txt).Width / 2)
            Canvas.SetTop(txt, 3)
            cnvsXscale.Children.Add(txt)
        Next

    End Sub
    Public Sub redrawYscale()

        ' redraw the y-scale axis:

        cnvsYscale.Children.Clear()

        Dim yScaleTitle As New TextBlock With {
            .Text = "Rate (mL/min)",
            .FontSize = 16,
            .FontWeight = FontWeights.Bold
        }

        ' text needs rotation. so as the canvas is initialized with the actual size, I rotate the TextBlock-element
        ' found here: https://stackoverflow.com/questions/687952/c-sharp-wpf-canvas-rotating-text

        yScaleTitle.RenderTransform = New RotateTransform(-90)
        cnvsYscale.Children.Add(yScaleTitle)


        ' The -90 rotation turns about the top-left corner, so the text runs upward from Top.
        ' Adding half its width to mid-height centers it vertically.
        Canvas.SetTop(yScaleTitle, cnvsGradient.ActualHeight / 2 + MeasureString(yScaleTitle.Text, yScaleTitle).Width / 2)
        Canvas.SetLeft(yScaleTitle, 30)

        ' find highest rate:
        maxRate = 0.1 ' in ml/min
        ' The scale never falls below 0.1, even when all rates are 0.
        For Each pmp In pump
            If pmp.rate1 > maxRate Then maxRate = pmp.rate1
            If pmp.rate2 > maxRate Then maxRate = pmp.rate2
        Next

        ' to find the correct yScale: round the maxRate up to wither 1, 2, 5 or 10...

        Dim maxVal As Double = 10 ^ Int(Math.Log10(maxRate))
        Dim scaledMaxRate = maxRate / maxVal
        If scaledMaxRate <= 1 Then
            maxRate = maxVal * 1
        ElseIf scaledMaxRate > 1 And scaledMaxRate <= 2 Then
            maxRate = maxVal * 2
        ElseIf scaledMaxRate > 2 And scaledMaxRate <= 5 Then
            maxRate = maxVal * 5
        Else
            maxRate = maxVal * 10
        End If

        yScaleMax = maxRate

        ' Five intervals, so ticks and labels fall at 0, 1/5 and so on up to the full scale.
        Dim scaleWidth As Double = maxRate / 5 ' tick interval
        For ml As Double = 0 To maxRate Step scaleWidth
            ' `Integer` rounds to whole pixels. It uses the scale canvas height, so the labels
            ' only match the plot if both canvases are the same height.
            Dim y As Integer = cnvsYscale.ActualHeight * (1 - ml / maxRate)
            Dim tick As New Line With {
                .Stroke = Brushes.Gray,
                .StrokeThickness = 1,
                .X1 = 0,
                .Y1 = y,
                .X2 = 3,
                .Y2 = y
            }
            cnvsYscale.Children.Add(tick)

            Dim lblY As New Label With {
                .Content = ml.ToString("g2"),
                .Foreground = Brushes.Gray,
                .VerticalContentAlignment = VerticalAlignment.Top
            }

            Canvas.SetLeft(lblY, 0)
            ' Raises the label 15 px so its text sits near the tick.
            Canvas.SetTop(lblY, y - 15)
            cnvsYscale.Children.Add(lblY)
        Next


    End Sub

    Public Sub calcGradientDuration()
        ' determined by the length of the RLC and the rate at which the pumps move it.
        ' assume the rate of the faster pump (or a fixed rate?)
        If mainVM.RLCsetSpeed <= 0 Then Exit Sub
        ' Assigns through the property, so the 0.1 minimum, pump updates, notification and redraw
        ' all apply.
        gradientDuration = mainVM.gradLen / mainVM.RLCsetSpeed / 60
        Debug.Print("grad dur: " & gradientDuration) ' min
    End Sub


    ' notifys wpf forms about changes in properties
    ' need to subscribe to NotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' `RaiseEvent` does nothing when no handler is attached, so calling it before any binding
    ''' exists is harmless.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


End Class

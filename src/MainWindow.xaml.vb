' Connects the window's canvases to mainVM and gradientView, shows the connection dialog, and then
' fills the pump list from the instruments it finds, or with two placeholder pumps when none are
' found. It then gives each pump its own rate-point list. A 500 ms DispatcherTimer runs only
' during an RLC run. On each tick it polls the RLC, logs speed against stopwatch time, adds speed
' over time into a position, and records each pump's rate against that position for the graph.
' pumpRatePts is indexed in step with pump, and CleanUp hands the instruments back on exit unless
' in demo mode.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class MainWindow
    ''' <summary>
    ''' Started and stopped with each RLC run; its tick handler is the only place graph points are
    ''' added during a run.
    ''' </summary>
    Dim StateTimer As New DispatcherTimer
    ''' <summary>
    ''' Distance built up from speed samples while moving right, in the speed's length unit because
    ''' time is in seconds. btnReverse resets it to 0.
    ''' </summary>
    Dim pos As Single = 0
    ''' <summary>
    ''' Time base for the speed samples and the gradient blend; restarted at each RLC start, so
    ''' ElapMs counts from the start of the run.
    ''' </summary>
    Dim sw As New Stopwatch

    ''' <summary>
    ''' The canvases must be handed to mainVM and gradientView before any drawing, and the modal
    ''' connect dialog must close before the instrument list is read.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Me.DataContext = mainVM
        With mainVM
            .cnvsLeftscale = Me.cnvsLeftScale
            .cnvsRightScale = Me.cnvsRightScale
            .cnvsBottomScale = Me.cnvsBottomScale
            .cnvsGraph = Me.cnvsGraph
        End With

        With gradientView
            .cnvsGradient = Me.cnvsGradient
            .cnvsXscale = Me.cnvsXscale
            .cnvsYscale = Me.cnvsYscale
            .RedrawGradient()
        End With

        ' Starts in the single-rate layout; width 0 hides the second rate column until
        ' chkGradient_Click widens it.
        colRate1.Header = "Rate (mL/min)"
        colRate2.Width = 0


        chkGradient.DataContext = gradientView

        Dim wnd As New wndConnect
        wnd.ShowDialog()

        ' With any instrument found, flDemoMode is cleared, so heater and cleanup calls reach the
        ' hardware.
        If TaltezoInstr.instrumentList.Count > 0 Then 'at least 1 instrument connected
            flDemoMode = False
            'create class for the pumps
            For Each inst As InstrumentInfo In TaltezoInstr.instrumentList
                If inst.IDN >= 6000000 And inst.IDN < 7000000 Then 'set up for pumps IDN: 6000001, 6900000, 6000002...
                    Dim newpump As New clsPump
                    ' The type index is an offset from the IDN: 6000001 gives 0 and 6000002 gives
                    ' 1.
                    newpump.pumpTypeIndex = inst.IDN - 6000001
                    ' Added to the list before its Index is read for the colour tables below.
                    pump.Add(newpump)
                    newpump.setCOMport(inst.COM)
                    ' Row Index of pumpCol gives the two bytes sent to the pump by setColor.
                    Dim cols() As Byte = {pumpCol(newpump.Index, 0), pumpCol(newpump.Index, 1)}
                    newpump.pumpColor = PumpColor(newpump.Index)
                    newpump.setColor(cols)
                    newpump.setControlMode()
                    newpump.setSyringeType(1)
                    newpump.getGradientRate1()
                ElseIf inst.IDN > 8000000 And inst.IDN <= 9000000 Then 'RLC
                    ' The RLC gets its port and remote mode here; the later start, heater and
                    ' state calls depend on it.
                    RLC.setCOMport(inst.COM)
                    RLC.setToRemote()
                End If
            Next
        Else 'no instruments connected
            'add dummy pumps for testing
            Dim dummyPump1 As New clsPump With {.pumpTypeIndex = 0, .pumpColor = PumpColor(0)}
            ' Two placeholder pumps, with no COM port, using colours 0 and 1, so the list and
            ' graph have content in demo mode.
            pump.Add(dummyPump1)
            Dim dummyPump2 As New clsPump With {.pumpTypeIndex = 0, .pumpColor = PumpColor(1)}
            pump.Add(dummyPump2)
        End If


        'set pump list view to observed collection
        lvPumps.ItemsSource = pump

        ' Must follow the filling of pump, because the tick and clear loops index pumpRatePts by
        ' pump position. If only the RLC is connected, ReDim(-1) leaves an empty array.
        ReDim mdlDeclarations.pumpRatePts(pump.Count - 1)
        For i = 0 To pump.Count - 1
            mdlDeclarations.pumpRatePts(i) = New List(Of Point)
        Next

        ' The scale canvases were laid out before mainVM had them, so they are drawn here once,
        ' after the pumps for the rate key are in the list.
        mainVM.drawXscale()
        mainVM.drawLeftYscale()
        mainVM.drawRightYscale()


        ' The handler is attached here, but the timer only starts from btnStartStopRLC.
        StateTimer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        AddHandler StateTimer.Tick, AddressOf stateTimer_tick

        sw.Start()

    End Sub
    ''' <summary>
    ''' CommandParameter is the pump's position in the list; the label is reset so the next press
    ''' starts pumping.
    ''' </summary>
    Sub btnFill_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = sender
        Dim pmp As Integer = btn.CommandParameter
        pump(pmp).Retrack()
        pump(pmp).btnStartStopStr = "Start"
    End Sub
    Sub btnStartStop_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = sender
        Dim pmp As Integer = btn.CommandParameter

        ' The button text decides the direction. While pumping, syringe change and fill are
        ' disabled, and stopping enables them again.
        If btn.Content = "Start" Then
            With pump(pmp)
                .canChangeSyringe = False
                .canFill = False
                .btnStartStopStr = "Stop"
                ' Manual start always uses rate1, whatever the gradient setting.
                .setSpeed(pump(pmp).rate1)
                .StartPumping()
            End With
        Else
            With pump(pmp)
                .canChangeSyringe = True
                .canFill = True
                .btnStartStopStr = "Start"
                .StopPumping()
            End With
        End If
    End Sub
    Private Sub chkGradient_Click(sender As Object, e As RoutedEventArgs) Handles chkGradient.Click

        If chkGradient.IsChecked() = True Then
            colRate1.Header = "Rate 1 (mL/min)"
            colRate2.Width = 100
        Else
            colRate1.Header = "Rate (mL/min)"
            colRate2.Width = 0
        End If
    End Sub
    ''' <summary>
    ''' Redraws only while a gradient is active.
    ''' </summary>
    Private Sub cnvsGradient_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles cnvsGradient.SizeChanged
        If gradientView.isGradient Then
            gradientView.RedrawGradient()
        End If
    End Sub
    ''' <summary>
    ''' The Home tab shows the RLC controls; any other tab shows the pump controls instead.
    ''' </summary>
    Private Sub myRibbon_SelectedTabChanged(sender As Object, e As SelectionChangedEventArgs) Handles myRibbon.SelectedTabChanged
        If myRibbon.SelectedTabItem Is ribTabHome Then
            mainVM.pumpVisibility = Visibility.Collapsed
            mainVM.RLCvisibility = Visibility.Visible
        Else
            mainVM.pumpVisibility = Visibility.Visible
            mainVM.RLCvisibility = Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' Each scale canvas redraws its own scale on resize; the graph canvas redraws the plot.
    ''' </summary>
    Private Sub cnvsBottomScale_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles cnvsBottomScale.SizeChanged
        mainVM.drawXscale()
    End Sub
    Private Sub cnvsLeftScale_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles cnvsLeftScale.SizeChanged
        mainVM.drawLeftYscale()
    End Sub
    Private Sub cnvsRightScale_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles cnvsRightScale.SizeChanged
        mainVM.drawRightYscale()
    End Sub
    Private Sub cnvsGraph_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles cnvsGraph.SizeChanged
        mainVM.drawCnvsGraph()
    End Sub
    Private Sub mnuSetSpeedScale_Click(sender As Object, e As RoutedEventArgs) Handles mnuSetSpeedScale.Click
        ' Val reads the leading number, so a blank entry or Cancel gives 0. The check below
        ' rejects it and the old maximum stays.
        Dim newMax As Single = Val(InputBox("Speed scale maximum (mm/sec)", "Set speed scale", leftYscaleMax))
        If newMax > 0 Then
            leftYscaleMax = newMax
            ' The graph is redrawn too, so the plot follows the new maximum.
            mainVM.drawLeftYscale()
            mainVM.drawCnvsGraph()
        End If
    End Sub
    Private Sub mnuSetRateScale_Click(sender As Object, e As RoutedEventArgs) Handles mnuSetRateScale.Click
        ' Same parsing and rejection of 0 as the speed scale, applied to the rate axis.
        Dim newMax As Single = Val(InputBox("Rate scale maximum (mL/min)", "Set rate scale", rightYscaleMax))
        If newMax > 0 Then
            rightYscaleMax = newMax
            mainVM.drawRightYscale()
            mainVM.drawCnvsGraph()
        End If
    End Sub
    Private Sub btnBasePlateHeater_Click(sender As Object, e As RoutedEventArgs) Handles btnBasePlateHeater.Click
        ' The label text holds the heater state. The UI toggles in demo mode, but the command is
        ' only sent when instruments are connected.
        If btnBasePlateHeaterON_OFF.Content = "ON" Then 'turn off heater
            btnBasePlateHeater.Style = FindResource("OFF_ButtonTemplate")
            btnBasePlateHeaterON_OFF.Content = "OFF"
            If Not flDemoMode Then RLC.setBaseHeat(False)
        Else
            btnBasePlateHeater.Style = FindResource("ON_ButtonTemplate")
            btnBasePlateHeaterON_OFF.Content = "ON"
            If Not flDemoMode Then RLC.setBaseHeat(True)
        End If
    End Sub
    ''' <summary>
    ''' Same toggle as the base plate heater, for the head heater.
    ''' </summary>
    Private Sub btnSlotDieHeater_Click(sender As Object, e As RoutedEventArgs) Handles btnSlotDieHeater.Click
        If btnSlotDieHeaterON_OFF.Content = "ON" Then 'turn off heater
            btnSlotDieHeater.Style = FindResource("OFF_ButtonTemplate")
            btnSlotDieHeaterON_OFF.Content = "OFF"
            If Not flDemoMode Then RLC.setHeadHeat(False)
        Else
            btnSlotDieHeater.Style = FindResource("ON_ButtonTemplate")
            btnSlotDieHeaterON_OFF.Content = "ON"
            If Not flDemoMode Then RLC.setHeadHeat(True)
        End If
    End Sub
    ''' <summary>
    ''' Puts each pump back in screen control mode and the RLC in local mode; nothing is sent in
    ''' demo mode.
    ''' </summary>
    Private Sub CleanUp()
        If Not flDemoMode Then
            For Each p In pump
                p.setControlModeScreen()
            Next
            RLC.setToLocal()
        End If
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        ' End stops the program at once without raising the window's Closing event, so CleanUp is
        ' called first here.
        CleanUp()
        End
    End Sub
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        CleanUp()
    End Sub
    ''' <summary>
    ''' Start path: timer, stopwatch restart, RLC speed and start, then a first speed sample near 0
    ''' ms so the tick always has a previous sample to pair with.
    ''' </summary>
    Private Sub btnStartStopRLC_Click(sender As Object, e As RoutedEventArgs) Handles btnStartStopRLC.Click
        If btnStartStopRLC.Header = "Start" Then
            StateTimer.Start()
            btnStartStopRLC.Header = "Stop"
            sw.Restart()
            RLC.setSpeed(mainVM.RLCsetSpeed)
            RLC.StartMoving()

            speedPts.Add(New clsSpeedTimePoint With {.ElapMs = sw.ElapsedMilliseconds, .speed = RLC.actualSpeed})
            For i = 0 To pump.Count - 1
                ' Cleared so that the StoppedRight branch of the tick stops each pump exactly once
                ' per run.
                pump(i).HasBeenStoppedAtRight = False
                If gradientView.isGradient Then
                    ' In gradient mode, old-type pumps just start and get a new speed on every
                    ' tick; other pumps run their own gradient through startGradient.
                    If pump(i).isOldPumpType Then
                        System.Threading.Thread.Sleep(50)
                        pump(i).StartPumping()
                    Else
                        pump(i).startGradient()
                    End If
                Else
                    pump(i).setSpeed(pump(i).rate1)
                    pump(i).StartPumping()
                End If
            Next
        Else
            ' Stop path: time base, timer and RLC stop first, then each pump gets StopPumping
            ' twice, 50 ms apart.
            sw.Stop()
            StateTimer.Stop()
            btnStartStopRLC.Header = "Start"
            RLC.StopMoving()
            System.Threading.Thread.Sleep(50)
            For i = 0 To pump.Count - 1
                pump(i).StopPumping()
                System.Threading.Thread.Sleep(50)
                pump(i).StopPumping()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Saves only if the run recorded positions and doSave agrees, then clears all run data and pos
    ''' so the next run plots from 0.
    ''' </summary>
    Private Sub btnReverse_Click(sender As Object, e As RoutedEventArgs) Handles btnReverse.Click
        RLC.ReverseToStartPosition()
        If speedPosPts.Count > 0 Then
            If doSave() Then SaveData(txtNotes.Text)
        End If
        txtNotes.Text = ""
        speedPts.Clear()
        speedPosPts.Clear()

        For i = 0 To pump.Count - 1
            pumpRatePts(i).Clear()
        Next
        pos = 0
    End Sub

    ''' <summary>
    ''' getState runs first so that State and actualSpeed are current for the sample and the button
    ''' update.
    ''' </summary>
    Private Sub stateTimer_tick()
        RLC.getState()
        speedPts.Add(New clsSpeedTimePoint With {.ElapMs = sw.ElapsedMilliseconds, .speed = RLC.actualSpeed})

        With btnStartStopRLC
            ' StoppedRight disables the button, so no run starts from the right end until a later
            ' tick reports another state.
            If RLC.State = clsRLC.eState.Stopped Or RLC.State = clsRLC.eState.StoppedLeft Then
                .Header = "Start"
                .Background = Brushes.Green
                .IsEnabled = True
            ElseIf RLC.State = clsRLC.eState.MovingRIGHT Then
                .Header = "Stop"
                .Background = Brushes.Red
                .IsEnabled = True
            ElseIf RLC.State = clsRLC.eState.StoppedRight Then
                ' The timer keeps ticking in this state; the flag keeps each pump from being
                ' stopped again on every tick.
                For Each p In pump
                    If p.HasBeenStoppedAtRight = False Then
                        p.StopPumping()
                        p.HasBeenStoppedAtRight = True
                    End If
                Next
                .Header = "Start"
                .Background = Brushes.Green
                .IsEnabled = False
            ElseIf RLC.State = clsRLC.eState.MovingLEFT Then
                .Header = "Stop"
                .Background = Brushes.Red
                .IsEnabled = True
            End If
        End With
        If speedPts.Count > 1 Then
            If RLC.State = clsRLC.eState.MovingRIGHT Then
                Dim sp1 As clsSpeedTimePoint = speedPts(speedPts.Count - 2)
                Dim sp2 As clsSpeedTimePoint = speedPts(speedPts.Count - 1)
                ' Trapezoid step: speeds 2 and 4 sampled 500 ms apart average 3, giving deltaPos =
                ' 3 × 500 / 1000 = 1.5.
                Dim avgSpeed As Double = (sp1.speed + sp2.speed) / 2
                Dim deltaTime As Double = sp2.ElapMs - sp1.ElapMs
                Dim deltaPos As Double
                ' If the interval is negative, deltaPos stays 0 and pos does not move back.
                If deltaTime >= 0 Then
                    deltaPos = (avgSpeed * deltaTime) / 1000 'sec
                End If

                pos += deltaPos
                ' The speed plot uses position, not time, on its x axis.
                speedPosPts.Add(New Point(pos, avgSpeed))

                'With gradient
                Dim rate As Double = 0
                ' Each pump gets a rate point at the same position. Only old-type pumps are sent
                ' the rate here, on every tick.
                For i = 0 To pump.Count - 1
                    If gradientView.isGradient Then
                        ' gradientDuration is in minutes, because ms are divided by 60000 per
                        ' minute. t = 0 gives rate1 and t = 1 gives rate2, which is kept once the
                        ' duration has passed. For example, 30000 ms of a 2-minute gradient gives
                        ' t = 0.25, so rates 1 and 3 blend to 1.5.
                        Dim t As Double = Math.Min(1, sw.ElapsedMilliseconds / (60000 * gradientView.gradientDuration))
                        rate = (1 - t) * pump(i).rate1 + t * pump(i).rate2
                    Else
                        rate = pump(i).rate1
                    End If
                    pumpRatePts(i).Add(New Point(pos, rate))
                    If pump(i).isOldPumpType Then
                        pump(i).setSpeed(rate)
                        Debug.Print("set old pump rate " & rate)
                    End If
                Next
                ' A gradient run ends when pos reaches mainVM.gradLen: timer, RLC and every pump
                ' are stopped.
                If gradientView.isGradient Then
                    If pos >= mainVM.gradLen Then
                        Debug.Print("pos: " & pos & "  gradLen: " & mainVM.gradLen)
                        If pos >= mainVM.gradLen Then
                            sw.Stop()
                            RLC.actualSpeed = 0
                            StateTimer.Stop()
                            btnStartStopRLC.Header = "Start"
                            RLC.StopMoving()

                            For i = 0 To pump.Count - 1
                                pump(i).StopPumping()
                            Next
                        End If
                    End If
                Else
                    ' Without a gradient, the run ends past 300: State is set to StoppedRight
                    ' locally and the pumps stop, but the timer keeps ticking.
                    If pos > 300 Then
                        RLC.State = clsRLC.eState.StoppedRight
                        RLC.actualSpeed = 0

                        For i = 0 To pump.Count - 1
                            pump(i).StopPumping()
                        Next
                    End If
                End If
            End If 'moving right
            ' Redraws on every tick once two samples exist, whether or not the RLC is moving
            ' right.
            mainVM.drawCnvsGraph()
        End If 'speedPts.count>1
    End Sub

    ''' <summary>
    ''' Saves with no notes argument, while the save after reverse passes txtNotes.Text.
    ''' </summary>
    Private Sub mnuSave_Click(sender As Object, e As RoutedEventArgs) Handles mnuSave.Click
        SaveData()
    End Sub

    Private Sub mnuNew_Click(sender As Object, e As RoutedEventArgs) Handles mnuNew.Click
        'erase all graph data and clear notes
        txtNotes.Text = ""
        speedPts.Clear()
        speedPosPts.Clear()
        For i = 0 To pump.Count - 1
            pumpRatePts(i).Clear()
        Next
        mainVM.drawCnvsGraph()
    End Sub

    ''' <summary>
    ''' Clears first so the loaded data does not mix with points already on the graph.
    ''' </summary>
    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click
        'erase all graph data and clear notes
        txtNotes.Text = ""
        speedPts.Clear()
        speedPosPts.Clear()
        For i = 0 To pump.Count - 1
            pumpRatePts(i).Clear()
        Next
        OpenFile()
        mainVM.drawCnvsGraph()
    End Sub

    Private Sub btnThicknessCalc_Click(sender As Object, e As RoutedEventArgs) Handles btnThicknessCalc.Click
        Dim wnd As New wndThicknessCalculator
        ' Show is not modal, so the main window stays usable.
        wnd.Show()
    End Sub

    Private Sub BtnTest_Click(sender As Object, e As RoutedEventArgs) Handles btnTest.Click
        ' The two coordinates are combined as high and low byte: X = 1 and Y = 44 show 300.
        Dim coord As Point = pump(0).getGradientTime()
        MessageBox.Show(coord.X * 256 + coord.Y)
    End Sub
End Class

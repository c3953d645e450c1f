Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Input

Public Class wndConnect
    ' Здесь будут храниться имена доступных COM-портов
    Private portNames As New List(Of String)
    ' Список обнаруженных инструментов
    Private instrumentList As New List(Of clsTaltezoInstrument)
    Private rlcCOMname As String

    Private Async Sub wndConnect_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Поиск и подключение инструментов
        lBox.Items.Add("connecting...")
        Me.Cursor = Cursors.Wait
        ' The port search runs on a worker thread so the window keeps repainting. The ListBox is
        ' only touched after the Await, back on the UI thread.
        Await Task.Run(Sub()
                           ' Поиск и подключение инструментов
                           TaltezoInstr.GetInstruments()
                       End Sub)
        ' Очищаем ListBox
        Me.lBox.Items.Clear()

        ' Проверяем, есть ли инструменты
        If TaltezoInstr.instrumentList.Count = 0 Then
            Me.lBox.Items.Add("No instruments connected!")
            Me.lBox.Items.Add("DEMO MODE")
            ' Demo mode is chosen only when the search finds no instrument.
            flDemoMode = True
        Else
            ' Проходим по каждому подключённому инструменту и отображаем его в ListBox
            flDemoMode = False
            For Each instrinfo As InstrumentInfo In TaltezoInstr.instrumentList
                ' Добавляем COM-порт и тип инструмента в ListBox
                Me.lBox.Items.Add(instrinfo.COM & vbTab & instrinfo.instrumentType)
            Next
        End If

        Me.Cursor = Cursors.Arrow

        ' OK stays disabled until the search has finished and flDemoMode is set.
        Me.btnOK.IsEnabled = True
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class

' Moves one run between the shared state in mdlDeclarations and a folder the user picks. The two
' SaveData overloads write the same files. One takes the note text as an argument; the other reads
' it from mainVM.txtNotes. OpenFile reads the files back into mainVM.txtNotes, speedPosPts and
' pumpRatePts, appending points after any already in those lists. Pump files are matched to pumps
' by index, so pumpRatePts must hold one list per entry in pump. doSave only asks a yes/no
' question and saves nothing itself.
Imports System.IO
Imports System.Windows.Forms
Imports Point = System.Windows.Point

''' <summary>
''' Saves and loads one run as a folder of text files: Notes.txt, RLC Speed.txt and one "Pump N
''' rate.txt" per pump. Each curve line holds X and Y, tab-separated, with two decimals and a
''' decimal point in any culture, as Val reads them.
''' </summary>
Module mdlIO
    ''' <summary>
    ''' Same as the parameterless SaveData, except that it writes the noteText argument instead of
    ''' mainVM.txtNotes.
    ''' </summary>
    Public Sub SaveData(noteText)
        Dim fdlg As New FolderBrowserDialog
        Dim result As System.Windows.Forms.DialogResult = fdlg.ShowDialog()
        If result = System.Windows.Forms.DialogResult.OK Then
            Dim path As String = fdlg.SelectedPath
            ' Cancelling the dialog or picking a folder that no longer exists returns without
            ' writing anything.
            If Directory.Exists(path) Then
                'Is it empty?
                Dim files() As String = Directory.GetFiles(path)
                ' Any file in the folder triggers the prompt, not only files this module writes.
                ' Answering No exits before anything is written.
                If files.Count > 0 Then
                    Dim proceed As Boolean = MessageBox.Show("Overwrite existing files?", "Warning, the folder is not empty", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = System.Windows.Forms.DialogResult.Yes
                    If proceed = False Then Exit Sub
                End If

                Dim sw As StreamWriter
                ' The StreamWriter constructor replaces an existing file of the same name.
                sw = New StreamWriter(path & "/Notes.txt")
                sw.Write(noteText)
                sw.Close()
                sw.Dispose()

                sw = New StreamWriter(path & "/RLC Speed.txt")
                Dim i As Integer
                For i = 0 To speedPosPts.Count - 1
                    Dim pt As Point = speedPosPts(i)
                    ' A point (3.14159, 0.5) is written as "3.14", a tab, then "0.50". The
                    ' invariant culture keeps the period that Val needs when the file is loaded.
                    sw.WriteLine(pt.X.ToString("f2", System.Globalization.CultureInfo.InvariantCulture) & vbTab & pt.Y.ToString("f2", System.Globalization.CultureInfo.InvariantCulture))
                Next
                sw.Close()
                sw.Dispose()

                'Pumps
                Dim pk As Integer
                For pk = 0 To pump.Count - 1
                    ' File numbers are 1-based, so pump index 0 goes to "Pump 1 rate.txt". Only
                    ' files 1 to pump.Count are rewritten, and any higher-numbered pump files
                    ' already in the folder stay there.
                    sw = New StreamWriter(path & "/Pump " & pk + 1 & " rate.txt")
                    Dim j As Integer
                    For j = 0 To pumpRatePts(pk).Count - 1
                        Dim pt As Point = pumpRatePts(pk).ElementAt(j)
                        sw.WriteLine(pt.X.ToString("f2", System.Globalization.CultureInfo.InvariantCulture) & vbTab & pt.Y.ToString("f2", System.Globalization.CultureInfo.InvariantCulture))
                    Next
                    sw.Close()
                    sw.Dispose()
                Next

            End If
        End If

    End Sub

    Public Function doSave() As Boolean
        Dim result As DialogResult = MessageBox.Show("Do you wish to save the data?", "RLC Log", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        ' True only for Yes; No gives False.
        Return result = DialogResult.Yes
    End Function

    Public Sub OpenFile()
        Dim fdlg As New FolderBrowserDialog
        Dim result As System.Windows.Forms.DialogResult = fdlg.ShowDialog()
        If result = System.Windows.Forms.DialogResult.OK Then
            Dim path As String = fdlg.SelectedPath
            If Directory.Exists(path) Then
                ' Each file is optional, and a missing file leaves the matching state unchanged.
                If File.Exists(path & "/Notes.txt") Then
                    Dim sr As New StreamReader(path & "/Notes.txt")
                    ' The notes replace the whole of mainVM.txtNotes.
                    mainVM.txtNotes = sr.ReadToEnd
                    sr.Close()
                    sr.Dispose()
                End If

                If File.Exists(path & "/RLC Speed.txt") Then
                    Dim sr2 As New StreamReader(path & "/RLC Speed.txt")
                    While sr2.EndOfStream = False
                        ' The Try sits inside the loop, so a bad line is skipped and reading goes
                        ' on. A line with no tab fails when it reads sItems(1).
                        Try
                            Dim line As String = sr2.ReadLine
                            Dim sItems() As String = line.Split(vbTab)
                            ' Val reads the leading number with a period as the decimal point in
                            ' any culture. For example, "3.14abc" gives 3.14, and text with no
                            ' leading number gives 0.
                            Dim ptX As Single = Val(sItems(0))
                            Dim ptY As Single = Val(sItems(1))
                            speedPosPts.Add(New Point(ptX, ptY))
                        Catch ex As Exception

                        End Try
                    End While
                    sr2.Close()
                    sr2.Dispose()
                End If

                'Pumps
                Dim pumpFileCount As Integer = 0
                ' Counts every file whose name contains "Pump" (case-sensitive), including
                ' unrelated files with that word. The warning only reports the count, and the loop
                ' below still reads files 1 to pump.Count.
                Dim filesInDir As String() = IO.Directory.GetFiles(path)
                For Each f As String In filesInDir
                    If IO.Path.GetFileName(f).Contains("Pump") Then pumpFileCount += 1
                Next
                If pumpFileCount > pump.Count Then
                    MessageBox.Show("Could not open all the pump files" & vbNewLine & "Try again using Demo Mode", "Warning")
                End If

                Dim i As Integer
                For i = 0 To pump.Count - 1
                    Dim filename As String = path & "/Pump " & i + 1 & " rate.txt"
                    If File.Exists(filename) Then
                        Dim sr2 As New StreamReader(filename)
                        ' Unlike the speed file, the Try wraps the whole loop. The first bad line
                        ' ends reading of that pump file, and the points added before it are kept.
                        Try
                            While sr2.EndOfStream = False
                                Dim line As String = sr2.ReadLine
                                Dim sItems() As String = line.Split(vbTab)
                                Dim ptX As Single = Val(sItems(0))
                                Dim ptY As Single = Val(sItems(1))
                                pumpRatePts(i).Add(New Point(ptX, ptY))
                            End While
                        Catch ex As Exception

                        End Try

                        ' Placed after the Try, so the reader is closed whether or not a line
                        ' failed.
                        sr2.Close()
                        sr2.Dispose()
                    End If


                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the notes from mainVM.txtNotes, the same field OpenFile fills, so a saved folder loads
    ''' back into the same places.
    ''' </summary>
    Public Sub SaveData()
        Dim fdlg As New FolderBrowserDialog
        Dim result As System.Windows.Forms.DialogResult = fdlg.ShowDialog()
        If result = System.Windows.Forms.DialogResult.OK Then
            Dim path As String = fdlg.SelectedPath
            If Directory.Exists(path) Then
                'Is it empty?
                Dim files() As String = Directory.GetFiles(path)
                If files.Count > 0 Then
                    Dim proceed As Boolean = MessageBox.Show("Overwrite existing files?", "Warning, the folder is not empty", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = System.Windows.Forms.DialogResult.Yes
                    If proceed = False Then Exit Sub
                End If

                ' Writes files in the same order and format as the overload above: notes, then
                ' speed, then one file per pump.
                Dim sw As StreamWriter
                sw = New StreamWriter(path & "/Notes.txt")
                sw.Write(mainVM.txtNotes)
                sw.Close()
                sw.Dispose()

                sw = New StreamWriter(path & "/RLC Speed.txt")
                Dim i As Integer
                For i = 0 To speedPosPts.Count - 1
                    Dim pt As Point = speedPosPts(i)
                    sw.WriteLine(pt.X.ToString("f2", System.Globalization.CultureInfo.InvariantCulture) & vbTab & pt.Y.ToString("f2", System.Globalization.CultureInfo.InvariantCulture))
                Next
                sw.Close()
                sw.Dispose()

                'Pumps
                Dim pk As Integer
                ' pumpRatePts(pk) must exist for each pump index.
                For pk = 0 To pump.Count - 1
                    sw = New StreamWriter(path & "/Pump " & pk + 1 & " rate.txt")
                    Dim j As Integer
                    For j = 0 To pumpRatePts(pk).Count - 1
                        Dim pt As Point = pumpRatePts(pk).ElementAt(j)
                        sw.WriteLine(pt.X.ToString("f2", System.Globalization.CultureInfo.InvariantCulture) & vbTab & pt.Y.ToString("f2", System.Globalization.CultureInfo.InvariantCulture))
                    Next
                    sw.Close()
                    sw.Dispose()
                Next

            End If
        End If
    End Sub

End Module

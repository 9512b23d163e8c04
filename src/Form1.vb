' Connects to a fiscal device over a serial port through HillFiscal1, reads its item-table size,
' and then deletes item entries on a background worker while counting the deletions. Button1 must
' run first: it sets oPrinter and Label1.Tag from the device reply and enables Button2, which
' starts the worker. Work reads one entry and deletes it, and NextPLU keeps deleting until a reply
' ends the run. When an entry looks corrupted, SplitPLUs bisects location numbers using the shared
' aPlus, iMin and imax, and then restarts Work. The worker talks through the form-level xP, whose
' port stays open between calls, and the UI reads the counters when the run completes.
Imports System.IO.Ports
Imports HillFiscal1.HillFiscal1

Public Class Form1

    ''' <summary>
    ''' Stays empty until Button1 recognises a location count, then holds FP600, FP550 or DP. DP
    ''' takes the entry number from field 0 with "P" removed, and the other models take it from
    ''' field 1.
    ''' </summary>
    Dim oPrinter As String = ""
    ''' <summary>
    ''' Counts the deletions the device confirmed in the current run. Button2 resets it and the
    ''' completion handler shows it.
    ''' </summary>
    Dim iObrisano As Integer = 0
    ''' <summary>
    ''' Holds the consecutive candidate location numbers for the bisection. Each step cuts away the
    ''' half that is ruled out, and a single remaining value is the target.
    ''' </summary>
    Dim aPlus As New List(Of Integer)
    Dim iLastGoodPLU As Integer = 1

    ''' <summary>
    ''' Sends "76;" and treats a reply with exactly three comma fields as a live device. Any other
    ''' reply stops here, and a first field of 1 adds an extra line to the message.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim xP As HillFiscal1.HillFiscal1 = New HillFiscal1.HillFiscal1

        xP.BaudRate = cmbBR.Text
        xP.Port = ComboBox1.Text

        ' Item(1) is the entry under key 1 of the sorted result, and it is read as the reply to
        ' the command just sent.
        Dim srl As SortedList(Of Integer, HillFiscal1.FPCommands) = xP.UserCommandFP600("76;")

        If srl.Item(1).sResponse Is Nothing Then
            MsgBox("Uredjaj se ne javlja. Proverite kabl i uredjaj.", MsgBoxStyle.Critical, Nothing)
            Label1.Text = ""
            Exit Sub
        ElseIf srl.Item(1).sResponse = "" Then
            MsgBox("Uredjaj se ne javlja. Proverite kabl i uredjaj.", MsgBoxStyle.Critical, Nothing)
            Label1.Text = ""
            Exit Sub
        ElseIf srl.Item(1).sResponse.Split(","c).Length = 3 Then
            MsgBox("Uredjaj je povezan.", MsgBoxStyle.Information, Nothing)
        Else
            Dim more As String = ""
            If srl.Item(1).sResponse.Split(","c)(0) = 1 Then more = vbCrLf + "Postoji nezatvoren isečak."
            MsgBox("Uredjaj se ne javlja. Proverite kabl i uredjaj." + more, MsgBoxStyle.Critical, Nothing)
            Label1.Text = ""
            Exit Sub
        End If

        srl = xP.UserCommandFP600("107;I")

        If srl.Item(1).sResponse.Split(","c).Length = 3 Then

            ' Deletion is only offered when field 2, the article count, is above zero.
            Button2.Enabled = CInt(srl.Item(1).sResponse.Split(","c)(2)) > 0

            ' If the value matches none of the three counts, oPrinter and Label1.Tag keep whatever
            ' they held before.
            Dim loc = srl.Item(1).sResponse.Split(","c)(1)
            ' Field 1, the location count, picks the model. It is stored in Label1.Tag as the
            ' search upper bound, and oPrinter picks the reply format.
            If loc = "81000" Then
                Label1.Text = "uredjaj:FP600, lokacija 81.000, artikala " + CStr(CInt(srl.Item(1).sResponse.Split(","c)(2)))
                Label1.Tag = 81000
                oPrinter = "FP600"
            ElseIf loc = "65023" Then
                Label1.Text = "uredjaj:FP550, lokacija 65.023, artikala " + CStr(CInt(srl.Item(1).sResponse.Split(","c)(2)))
                Label1.Tag = 65023
                oPrinter = "FP550"
            ElseIf loc = "10000" Then
                Label1.Text = "uredjaj:DP, lokacija 10.000, artikala " + CStr(CInt(srl.Item(1).sResponse.Split(","c)(2)))
                Label1.Tag = 10000
                oPrinter = "DP"
            End If
        End If


    End Sub


    ''' <summary>
    ''' F5 rescans the serial ports with the same steps as form load, so a device plugged in later
    ''' can be picked.
    ''' </summary>
    Private Sub Form1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If e.KeyCode = Keys.F5 Then
            ComboBox1.Items.Clear()
            Dim sXports As New SortedDictionary(Of String, String)
            For Each sP In SerialPort.GetPortNames()
                Console.WriteLine(sP)
                Try
                    ' SortedDictionary.Add throws on a duplicate key, so the empty catch keeps
                    ' each port name once, in sorted order.
                    sXports.Add(sP, sP)
                Catch ex As Exception

                End Try

            Next
            For Each drSP In sXports.Keys
                ComboBox1.Items.Add(drSP)
            Next

            Try
                ' First throws when no port exists, and the catch leaves the combo box empty.
                ComboBox1.Text = sXports.First.Value
            Catch ex As Exception

            End Try

        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sXports As New SortedDictionary(Of String, String)
        For Each sP In SerialPort.GetPortNames()
            Console.WriteLine(sP)
            Try
                sXports.Add(sP, sP)
            Catch ex As Exception

            End Try

        Next
        For Each drSP In sXports.Keys
            ComboBox1.Items.Add(drSP)
        Next

        Try
            ComboBox1.Text = sXports.First.Value
        Catch ex As Exception

        End Try

        Dim bRates() As Integer = {4800, 9600, 19200, 38400, 57600, 115200, 230400}
        cmbBR.Items.Clear()
        For i = 0 To 6
            cmbBR.Items.Add(bRates(i))
        Next



        ' The default of 19200 is one of the listed rates and is converted to text for the combo
        ' box.
        cmbBR.Text = 19200

        Label1.Text = ""

        ' The worker thread reads the combo boxes and Label1, and writes Label2 through Invoke. This
        ' turns off the cross-thread check that would otherwise throw on those reads.
        Control.CheckForIllegalCrossThreadCalls = False

    End Sub

    ''' <summary>
    ''' Instance shared by the worker methods for every _PortOpened call. Work closes and recreates
    ''' it, and the completion handler closes it. The local xP variables in the click handlers hide
    ''' this field.
    ''' </summary>
    Private xP As HillFiscal1.HillFiscal1
    Private imax As Integer = 80000
    Private iMin As Integer = 0


    ''' <summary>
    ''' Goes through the shared open-port instance. Only a reply of exactly "P" counts as a deletion
    ''' and moves the progress bar by one step through ProgressChanged.
    ''' </summary>
    Public Function DeletePLU(ByVal iPLU As Integer) As Boolean

        Dim res = xP.UserCommandFP600_PortOpened("107;D" + CStr(iPLU))
        If res.Item(1).sResponse = "P" Then
            iObrisano += 1
            bwork.ReportProgress(1)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same counting as DeletePLU, but it builds a new instance from the combo box settings for
    ''' each call instead of using the shared port.
    ''' </summary>
    Public Function DeletePLU2(ByVal iPLU As Integer) As Boolean
        Dim xP As HillFiscal1.HillFiscal1 = New HillFiscal1.HillFiscal1

        xP.BaudRate = cmbBR.Text
        xP.Port = ComboBox1.Text

        Dim res = xP.UserCommandFP600("107;D" + CStr(iPLU))
        If res.Item(1).sResponse = "P" Then
            iObrisano += 1
            bwork.ReportProgress(1)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The button toggles its role. While its caption is "Otkaži" it only asks the worker to
    ''' cancel; otherwise it checks the device and starts a run.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        If Button2.Text = "Otkaži" Then
            bwork.CancelAsync()
        Else
            Dim xP As HillFiscal1.HillFiscal1 = New HillFiscal1.HillFiscal1

            xP.BaudRate = cmbBR.Text
            xP.Port = ComboBox1.Text


            Dim res = xP.UserCommandFP600("107;I")

            If res.Item(1).sResponse IsNot Nothing AndAlso res.Item(1).sResponse.Split(","c).Length = 3 Then
                ' The maximum is set to the article count, so each confirmed deletion advances the
                ' bar one step.
                pbar.Maximum = CInt(res.Item(1).sResponse.Split(","c)(2))
            Else
                MsgBox("Uredjaj se ne javlja. Proverite kabl i uredjaj.", MsgBoxStyle.Critical, Nothing)
                Label1.Text = ""
                Exit Sub
            End If

            pbar.Visible = True
            Button2.Text = "Otkaži"
            iObrisano = 0
            ' Button1 stays disabled for the run, so oPrinter and Label1.Tag cannot change under
            ' the worker.
            Button1.Enabled = False
            bwork.RunWorkerAsync()
        End If
    End Sub


    ''' <summary>
    ''' Bisects for a location whose entry reads as corrupted. Cancellation is checked on each
    ''' recursive step, and the recursion depth grows with log2 of the location count.
    ''' </summary>
    Public Sub SplitPLUs(ByVal iPlu As Integer)
        If bwork.CancellationPending Then Exit Sub

        If aPlus.Count = 1 Then
            ' Once one candidate remains it is deleted, and Work is called again, so the scan
            ' restarts from the first query.
            DeletePLU(aPlus(0))
            Work()
        Else

            Label2.Invoke(Sub()
                              Label2.Text = "bad location - searching " + CStr(iPlu) + " range " + CStr(iMin) + "-" + CStr(imax)
                              Label2.Refresh()
                          End Sub)
            Dim res = xP.UserCommandFP600_PortOpened("107;F" + CStr(iPlu))

            ' An empty reply moves the upper bound down. With iMin 0 and iPlu 5000, imax becomes
            ' 5000, the next probe is 2500, and every candidate from 5000 upward is removed.
            If res.Item(1).sResponse = "F" Or res.Item(1).sResponse = "0,0" Then
                imax = iPlu
                ' The / operator gives a Double and CInt rounds half to even, so iMin 0 and iPlu 5
                ' give 2.5, which becomes 2.
                Dim iP = CInt(iMin + ((iPlu - iMin) / 2))
                aPlus.RemoveRange(aPlus.IndexOf(iPlu), aPlus.Count - aPlus.IndexOf(iPlu))
                SplitPLUs(iP)
            ElseIf IsDjubre(res.Item(1).sResponse) Then
                iMin = iPlu
                Dim iP = CInt(iPlu + Math.Ceiling((imax - iPlu) / 2))
                aPlus.RemoveRange(0, aPlus.IndexOf(iPlu))
                SplitPLUs(iP)
            Else
                imax = iPlu
                Dim iP = CInt(iMin + (iPlu - iMin) / 2)
                aPlus.RemoveRange(aPlus.IndexOf(iPlu), aPlus.Count - aPlus.IndexOf(iPlu))
                SplitPLUs(iP)
            End If
        End If

    End Sub

    ''' <summary>
    ''' An entry counts as corrupted when field 5 starts with XXXXX, and on DP also when its number
    ''' exceeds the location count, as in Work. The response needs at least six comma fields, or the
    ''' index throws.
    ''' </summary>
    Function IsDjubre(ByVal sVal As String)
        Return sVal.Split(","c)(5).Trim.StartsWith("XXXXX") Or (oPrinter = "DP" AndAlso sVal.Split(","c)(0).Replace("P", "") > Label1.Tag)
    End Function

    ''' <summary>
    ''' Deletes entries one by one in a loop. A response not starting with "P"
    ''' ends the run by requesting cancellation.
    ''' </summary>
    Public Sub NextPLU()
        Do Until bwork.CancellationPending

            Dim res = xP.UserCommandFP600_PortOpened("107;N")

            ' The loop ends when a reply does not start with "P". CancelAsync sets
            ' CancellationPending, and the Do Until check stops on the next pass.
            If res.Item(1).sResponse.StartsWith("P") Then
                If IsDjubre(res.Item(1).sResponse) Then

                    aPlus.Clear()
                    ' Label1.Tag holds the location count reported for the model, so the search covers
                    ' 1 to that count.
                    For i As Integer = 1 To Label1.Tag
                        aPlus.Add(i)
                    Next
                    iMin = 0
                    imax = Label1.Tag
                    ' Half the location count starts the search. For 65023, 32511.5 is passed to
                    ' the Integer parameter and rounds half to even, giving 32512.
                    SplitPLUs(Label1.Tag / 2)
                    Exit Sub
                Else
                    Select Case oPrinter
                        Case "DP"
                            Label2.Invoke(Sub()
                                              Label2.Text = "brišem " + res.Item(1).sResponse.Split(","c)(5).Trim
                                              Label2.Refresh()
                                          End Sub)
                            ' A DP reply such as "P123,…" yields the entry number 123.
                            DeletePLU(res.Item(1).sResponse.Split(","c)(0).Replace("P", ""))
                        Case Else
                            Label2.Invoke(Sub()
                                              Label2.Text = "brišem " + res.Item(1).sResponse.Split(","c)(5).Trim
                                              Label2.Refresh()
                                          End Sub)
                            DeletePLU(res.Item(1).sResponse.Split(","c)(1))
                    End Select

                End If
            Else
                bwork.CancelAsync()
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Runs the same bisection without the device, treating the number in TextBox1 as the target.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        imax = 81000
        iMin = 1

        aPlus.Clear()
        For i = 1 To 81000
            aPlus.Add(i)
        Next
        ' Before this call iMin is 1 and imax is 81000, so 40500 is the first probe.
        divertPLU(40500)
    End Sub

    Public Sub divertPLU(ByVal iPLU As Integer)
        Console.WriteLine(iPLU & vbTab & iMin & vbTab & imax & vbTab & aPlus.Count)
        If aPlus.Count = 1 Then
            MsgBox(aPlus(0))
            Exit Sub
        End If
        ' Late-bound numeric comparison. With a target of 100, probe 40500 is larger, so imax
        ' becomes 40500 and the next probe is 1 + Floor(40499 / 2) = 20250.
        If iPLU <= TextBox1.Text Then
            iMin = iPLU
            Dim iPlus As Integer = CInt(iPLU + Math.Ceiling((imax - iPLU) / 2))
            aPlus.RemoveRange(0, aPlus.IndexOf(iPLU))
            divertPLU(iPlus)
        Else
            imax = iPLU
            Dim iPlus As Integer = CInt(iMin + Math.Floor((iPLU - iMin) / 2))
            aPlus.RemoveRange(aPlus.IndexOf(iPLU), aPlus.Count - aPlus.IndexOf(iPLU))
            divertPLU(iPlus)
        End If
    End Sub

    ''' <summary>
    ''' The empty catch swallows any exception from Work, so the worker still completes and the
    ''' completion handler resets the form.
    ''' </summary>
    Private Sub bwork_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwork.DoWork
        Try
            Work()
        Catch ex As Exception

        End Try
    End Sub

    Sub Work()

        ' The shared port is closed first, so the separate query instance below can open the same
        ' serial port.
        If Not xP Is Nothing Then
            If xP.spFP600.IsOpen Then
                xP.ClosePort()
            End If
        End If

        Dim xData As New HillFiscal1.HillFiscal1

        xData.BaudRate = cmbBR.Text
        xData.Port = ComboBox1.Text

        Dim res = xData.UserCommandFP600("107;F")

        ' If the reply does not start with "P", no deletion happens and the worker simply
        ' finishes.
        If res.Item(1).sResponse.StartsWith("P") Then

            Select Case oPrinter
                Case "DP"
                    ' On DP, an entry number above the location count is treated as corrupted and
                    ' starts the bisection instead of a deletion.
                    If res.Item(1).sResponse.Split(","c)(0).Replace("P", "") > Label1.Tag Then
                        ' Every model uses the eFP600 constructor with the chosen port and baud
                        ' rate. This instance carries all following _PortOpened calls.
                        xP = New HillFiscal1.HillFiscal1(eFiscalRegisterType.eFP600, "", ComboBox1.Text, cmbBR.Text)
                        aPlus.Clear()
                        For i As Integer = 1 To Label1.Tag
                            aPlus.Add(i)
                        Next
                        iMin = 0
                        imax = Label1.Tag
                        SplitPLUs(Label1.Tag / 2)
                    Else
                        xP = New HillFiscal1.HillFiscal1(eFiscalRegisterType.eFP600, "", ComboBox1.Text, cmbBR.Text)
                        DeletePLU(res.Item(1).sResponse.Split(","c)(0).Replace("P", ""))
                        NextPLU()
                    End If

                Case Else
                    If IsDjubre(res.Item(1).sResponse) Then
                        xP = New HillFiscal1.HillFiscal1(eFiscalRegisterType.eFP600, "", ComboBox1.Text, cmbBR.Text)
                        aPlus.Clear()
                        For i As Integer = 1 To Label1.Tag
                            aPlus.Add(i)
                        Next
                        iMin = 0
                        imax = Label1.Tag
                        SplitPLUs(Label1.Tag / 2)
                    Else
                        xP = New HillFiscal1.HillFiscal1(eFiscalRegisterType.eFP600, "", ComboBox1.Text, cmbBR.Text)
                        DeletePLU(res.Item(1).sResponse.Split(","c)(1))
                        NextPLU()
                    End If
            End Select
        End If
    End Sub

    Private Sub bwork_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwork.ProgressChanged
        ' Runs on the UI thread once for each confirmed deletion reported by DeletePLU.
        pbar.Value += 1
        pbar.Refresh()
    End Sub

    Private Sub bwork_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwork.RunWorkerCompleted
        Try
            ' The close is wrapped because xP stays Nothing when Work ended before creating it.
            Me.xP.ClosePort()
        Catch ex As Exception

        End Try

        Dim xP As HillFiscal1.HillFiscal1 = New HillFiscal1.HillFiscal1

        xP.BaudRate = cmbBR.Text
        xP.Port = ComboBox1.Text

        Dim srl As SortedList(Of Integer, HillFiscal1.FPCommands) = xP.UserCommandFP600("107;I")


        ' Re-queries the device to refresh the label. If there is no valid reply, the count is
        ' shown, an error is shown and the form closes.
        If srl.Item(1).sResponse IsNot Nothing AndAlso srl.Item(1).sResponse.Split(","c).Length = 3 Then
            Button2.Enabled = True
            Dim loc = srl.Item(1).sResponse.Split(","c)(1)
            If loc = "81000" Then
                Label1.Text = "uredjaj:FP600, lokacija 81.000, artikala " + CStr(CInt(srl.Item(1).sResponse.Split(","c)(2)))
            ElseIf loc = "65023" Then
                Label1.Text = "uredjaj:FP550, lokacija 65.023, artikala " + CStr(CInt(srl.Item(1).sResponse.Split(","c)(2)))
            ElseIf loc = "10000" Then
                Label1.Text = "uredjaj:DP, lokacija 10.000, artikala " + CStr(CInt(srl.Item(1).sResponse.Split(","c)(2)))
            End If
            ' Tag is set to the reply field as a string here, so later comparisons against it are
            ' late-bound conversions. oPrinter keeps its earlier value.
            Label1.Tag = srl.Item(1).sResponse.Split(","c)(1)
        Else
            MessageBox.Show("Obrisano artikala: " & iObrisano)
            MsgBox("Uredjaj se ne javlja. Proverite kabl i uredjaj.", MsgBoxStyle.Critical, Nothing)
            Label1.Text = ""
            Me.Close()
            Exit Sub
        End If

        MessageBox.Show("Obrisano artikala: " & iObrisano)

        Button1.Enabled = True
        pbar.Value = 0
        pbar.Hide()
        Label2.Text = ""
        Button2.Text = "Obriši"
        ' Button2 is disabled after a run, so Button1 has to be pressed again before another
        ' deletion run.
        Button2.Enabled = False
        Me.Refresh()
    End Sub

    Private Sub Button4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button4.Click
        Me.Close()
    End Sub
End Class

' Runs Form1 as the program does, on a thread with a Windows Forms message loop, beside the printer
' stand-in on a serial line (stubs/serial-line.sh), and closes the message boxes it shows, keeping
' their text.
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module FormSession

    ReadOnly stubs As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
    ReadOnly shown As New List(Of String)

    Public Function Shipped(ByVal file As String) As String
        Return IO.Path.Combine(stubs, "FiscalPrinter", file)
    End Function

    ''' <summary>Writes an articles file: the location count line, then the location:record lines.</summary>
    Public Function Articles(ByVal ParamArray lines() As String) As String
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ''' <summary>Writes an FP600 articles file with good records at locations 1 to count.</summary>
    Public Function GoodArticles(ByVal count As Integer) As String
        Return Articles({"81000"}.Concat(Enumerable.Range(1, count).Select(Function(i) i & ":P," & i & ",A,1.00,1,Artikal")).ToArray())
    End Function

    Public Function StartLine(ByVal articlesFile As String, ByVal port As String) As Process
        Dim line = Process.Start(New ProcessStartInfo("sh", String.Join(" ", IO.Path.Combine(stubs, "serial-line.sh"), articlesFile, port)) With {.UseShellExecute = False})
        Dim deadline = Now.AddSeconds(10)
        While Not IO.File.Exists(port) And Now < deadline
            Thread.Sleep(50)
        End While
        Return line
    End Function

    Public Sub StopLine(ByVal line As Process)
        Process.Start(New ProcessStartInfo("kill", line.Id.ToString) With {.UseShellExecute = False}).WaitForExit()
        line.WaitForExit()
    End Sub

    ' Mono's Windows Forms posts BackgroundWorker's progress and completion to the thread that first
    ' used it, so every test's window lives on this one thread; ui is made there.
    Private ui As Control

    Private Sub StartWindowsThread()
        Dim ready As New ManualResetEvent(False)
        Dim thread As New Thread(Sub() RunWindows(ready)) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        ready.WaitOne()
    End Sub

    Private Sub RunWindows(ByVal ready As ManualResetEvent)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ui = New Control
        ui.CreateControl()
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler closer.Tick, AddressOf CloseMessageBoxes
        closer.Start()
        ready.Set()
        Application.Run()
    End Sub

    ''' <summary>Closes each message box that shows, keeping its text.</summary>
    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList()
            shown.Add(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
            box.Close()
        Next
    End Sub

    ''' <summary>
    ''' Shows Form1 on the windows' thread and runs the test there; with an articles file, the
    ''' printer stand-in answers on port, and port is chosen.
    ''' </summary>
    Public Sub WithForm(ByVal test As Action(Of Form1), Optional ByVal articlesFile As String = Nothing, Optional ByVal port As String = "/dev/ttyUSB9")
        Dim line = If(articlesFile Is Nothing, Nothing, StartLine(articlesFile, port))
        Dim failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        If ui Is Nothing Then StartWindowsThread()
        ui.Invoke(New MethodInvoker(
            Sub()
                Using form As New Form1
                    Try
                        form.Show()
                        If line IsNot Nothing Then form.ComboBox1.Text = port
                        test(form)
                    Catch ex As Exception
                        failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                    End Try
                End Using
            End Sub))
        If line IsNot Nothing Then StopLine(line)
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    ''' <summary>Handles the window's messages until done() holds, or fails after 60 seconds.</summary>
    Public Sub PumpUntil(ByVal done As Func(Of Boolean))
        Dim deadline = Now.AddSeconds(60)
        While Not done()
            Assert.True(Now < deadline, "timed out")
            Application.DoEvents()
            Thread.Sleep(1)
        End While
    End Sub

    ''' <summary>
    ''' Clicks the button and gives the text of each message box that shows; with awaited, goes on
    ''' until a box that starts with it has shown.
    ''' </summary>
    Public Function Click(ByVal button As Button, Optional ByVal awaited As String = Nothing) As List(Of String)
        Dim before = shown.Count
        button.PerformClick()
        If awaited IsNot Nothing Then PumpUntil(Function() shown.Skip(before).Any(Function(m) m.StartsWith(awaited)))
        Return shown.Skip(before).ToList()
    End Function

End Module

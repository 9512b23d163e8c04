Imports System.IO.Ports

Public Class Form1Tests

    Const NoAnswer = "Uredjaj se ne javlja. Proverite kabl i uredjaj."

    <Fact>
    Public Sub StartListsTheSortedPortsAndTheBaudRatesWith19200Chosen()
        WithForm(Sub(form)
                     ' The port names are deduplicated and sorted, so the comparison holds
                     ' whatever order GetPortNames gives; with no ports at all, the first combo
                     ' text is expected to be empty.
                     Dim ports = SerialPort.GetPortNames().Distinct().OrderBy(Function(p) p).ToList()
                     Assert.Equal(ports, form.ComboBox1.Items.Cast(Of String))
                     Assert.Equal(If(ports.FirstOrDefault, ""), form.ComboBox1.Text)
                     Assert.Equal({4800, 9600, 19200, 38400, 57600, 115200, 230400}, form.cmbBR.Items.Cast(Of Integer))
                     Assert.Equal("19200", form.cmbBR.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub F5ListsAPortLinkedAfterTheWindowOpened()
        WithForm(Sub(form)
                     Dim line = StartLine(Shipped("fp600.txt"), "/dev/ttyUSB8")
                     Try
                         ' OnKeyUp is protected on Control, so it is reached by reflection to
                         ' deliver F5 as if the key were released on the form.
                         GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {New KeyEventArgs(Keys.F5)})
                         Assert.Contains("/dev/ttyUSB8", form.ComboBox1.Items.Cast(Of String))
                     Finally
                         ' WithForm was given no articles file here, so it won't stop this line;
                         ' the Finally kills it even when the assertion fails.
                         StopLine(line)
                     End Try
                 End Sub)
    End Sub

    <Fact>
    Public Sub CloseClosesTheWindow()
        WithForm(Sub(form)
                     form.Button4.PerformClick()
                     Assert.True(form.IsDisposed)
                 End Sub)
    End Sub

    <Theory>
    <InlineData("100")>
    <InlineData("81000")>
    Public Sub TheHalvingCheckFindsTheNumberTyped(ByVal number As String)
        WithForm(Sub(form)
                     form.TextBox1.Text = number
                     ' Click gives the text of every box shown during the click, so exactly one
                     ' box holding the typed number is expected, for a small number and for the
                     ' FP600 location count.
                     Assert.Equal({number}, Click(form.Button3))
                 End Sub)
    End Sub

    <Theory>
    <InlineData("fp600.txt", "uredjaj:FP600, lokacija 81.000, artikala 6")>
    <InlineData("fp550.txt", "uredjaj:FP550, lokacija 65.023, artikala 5")>
    <InlineData("dp.txt", "uredjaj:DP, lokacija 10.000, artikala 5")>
    Public Sub ConnectNamesTheModelAndItsArticles(ByVal file As String, ByVal model As String)
        WithForm(Sub(form)
                     Assert.Equal({"Uredjaj je povezan."}, Click(form.Button1))
                     Assert.Equal(model, form.Label1.Text)
                     Assert.True(form.Button2.Enabled)
                 End Sub, Shipped(file))
    End Sub

    <Fact>
    Public Sub ConnectTellsOfAnOpenReceipt()
        WithForm(Sub(form)
                     Assert.Equal({NoAnswer + vbCrLf + "Postoji nezatvoren isečak."}, Click(form.Button1))
                     Assert.Equal("", form.Label1.Text)
                     Assert.False(form.Button2.Enabled)
                 End Sub, Articles("81000,open", "1:P,1,A,120.00,10,Mleko"))
    End Sub

    <Fact>
    Public Sub ConnectWithNoPrinterSaysItDoesNotAnswer()
        WithForm(Sub(form) Assert.Equal({NoAnswer}, Click(form.Button1)))
    End Sub

    ''' <summary>Connects, deletes the articles and gives the message and the articles left.</summary>
    Private Function DeleteAll(ByVal form As Form1) As String
        ' Button2's deletion reports later, so the click waits for the "Obrisano" box; clicking
        ' Button1 again reconnects so the label gives the count left, e.g. "Obrisano artikala: 6;
        ' artikala 0".
        Assert.Equal({"Uredjaj je povezan."}, Click(form.Button1))
        Dim shown = Click(form.Button2, "Obrisano")
        Click(form.Button1)
        Return shown.Last + "; " + form.Label1.Text.Split(","c).Last.Trim
    End Function

    <Fact>
    Public Sub DeleteArticlesDeletesGoodAndCorruptedRecords()
        WithForm(Sub(form) Assert.Equal("Obrisano artikala: 6; artikala 0", DeleteAll(form)), Shipped("fp600.txt"))
        ' Ten thousand records, deleted one after another by the worker thread.
        WithForm(Sub(form) Assert.Equal("Obrisano artikala: 10000; artikala 0", DeleteAll(form)), GoodArticles(10000))
    End Sub

    <Fact>
    Public Sub APrinterFallingSilentEndsTheRunWithTheCountAndCloses()
        ' The line is started here, not by WithForm, so the test decides when it dies: the timer
        ' kills it once, 300 ms into the run.
        Dim line = StartLine(GoodArticles(2000), "/dev/ttyUSB8")
        WithForm(Sub(form)
                     form.ComboBox1.Text = "/dev/ttyUSB8"
                     Click(form.Button1)
                     Using unplug As New Threading.Timer(Sub(state) StopLine(line), Nothing, 300, -1)
                         ' Waiting for the no-answer box, the first box must give the count
                         ' deleted before the line died, and it must be followed only by the
                         ' no-answer box.
                         Dim shown = Click(form.Button2, NoAnswer)
                         Assert.StartsWith("Obrisano artikala: ", shown(0))
                         Assert.Equal({NoAnswer}, shown.Skip(1))
                     End Using
                     Assert.True(form.IsDisposed)
                 End Sub)
    End Sub

    ' Each hunt searches the locations of the model: the DP one started in Work, the FP550 one in
    ' NextPLU after a good record, up to the last location. On DP a number beyond the locations
    ' marks the record corrupted in the hunt too.
    <Theory>
    <InlineData("10000", "9000:P99999,X,XXXXX,0,0,XXXXXXXXXX", "Obrisano artikala: 1; artikala 0")>
    <InlineData("65023", "3:P,3,A,120.00,10,Mleko|60000:P,99999,X,XXXXX,0,XXXXXXXXXX", "Obrisano artikala: 2; artikala 0")>
    <InlineData("65023", "65023:P,99999,X,XXXXX,0,XXXXXXXXXX", "Obrisano artikala: 1; artikala 0")>
    <InlineData("10000", "50:P12345,A,1.00,1,0,Artikal|60:P60,A,1.00,1,0,Mleko", "Obrisano artikala: 2; artikala 0")>
    Public Sub EachHuntSearchesTheLocationsOfTheModel(ByVal locations As String, ByVal records As String, ByVal result As String)
        WithForm(Sub(form) Assert.Equal(result, DeleteAll(form)), Articles({locations}.Concat(records.Split("|"c)).ToArray()))
    End Sub

    ' The halving: a probe that finds the corrupted record raises the lower bound, "F" or a good
    ' record lowers the upper one, and the one candidate left is deleted.
    <Theory>
    <InlineData("80000:P,99999,X,XXXXX,0,XXXXXXXXXX", "Obrisano artikala: 1; artikala 0")>
    <InlineData("1:P,99999,X,XXXXX,0,XXXXXXXXXX", "Obrisano artikala: 1; artikala 0")>
    <InlineData("10:P,99999,X,XXXXX,0,XXXXXXXXXX|80999:P,80999,A,99.90,5,Sok", "Obrisano artikala: 2; artikala 0")>
    Public Sub TheHuntHalvesTheLocationsToTheCorruptedRecord(ByVal records As String, ByVal result As String)
        ' A probe "107;F<n>" yields the first record at or above n, so with the corrupted record
        ' at 80000, every probe up to 80000 finds it and every one above gets "F".
        WithForm(Sub(form) Assert.Equal(result, DeleteAll(form)), Articles({"81000"}.Concat(records.Split("|"c)).ToArray()))
    End Sub

    <Fact>
    Public Sub CancelStopsTheRunWithTheCountDeletedSoFar()
        WithForm(Sub(form)
                     Click(form.Button1)
                     Click(form.Button2)
                     ' Waiting until the bar reaches 1 ensures the run is under way before Button2
                     ' is clicked again to cancel.
                     PumpUntil(Function() form.pbar.Value >= 1)
                     Assert.Equal("Otkaži", form.Button2.Text)
                     ' The count is the last word of the "Obrisano" box; if, say, 300 were
                     ' deleted, reconnecting must show "artikala 500".
                     Dim deleted = CInt(Click(form.Button2, "Obrisano").Last.Split(" "c).Last)
                     Click(form.Button1)
                     Assert.InRange(deleted, 1, 799)
                     Assert.Equal("artikala " & (800 - deleted), form.Label1.Text.Split(","c).Last.Trim)
                 End Sub, GoodArticles(800))
    End Sub

End Class

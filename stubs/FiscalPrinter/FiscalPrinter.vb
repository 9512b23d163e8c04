' Stands in for the fiscal printer, a device: reads commands, each ended by CR, on standard input
' and answers each with one line ended by CR on standard output, from the articles file named on
' the command line. Its first line is the location count (81000 FP600, 65023 FP550, 10000 DP),
' with ",open" after it while a receipt is open; each further line is <location>:<record>.
' Deletions last while it runs.
Module FiscalPrinter

    Dim articles As New SortedDictionary(Of Integer, String)
    Dim iLocations As Integer
    Dim bReceiptOpen As Boolean
    Dim iCurrent As Integer

    Sub Main(ByVal args() As String)
        Dim lines = IO.File.ReadAllLines(args(0))
        Dim head = lines(0).Split(","c)
        iLocations = CInt(head(0))
        bReceiptOpen = head.Length > 1 AndAlso head(1).Trim = "open"
        For Each line In lines.Skip(1).Where(Function(l) l.Contains(":"))
            articles(CInt(line.Substring(0, line.IndexOf(":")))) = line.Substring(line.IndexOf(":") + 1)
        Next

        Dim command As New Text.StringBuilder
        Dim c = Console.In.Read()
        While c <> -1
            If c = 13 Then
                Console.Out.Write(Answer(command.ToString) + vbCr)
                Console.Out.Flush()
                command.Clear()
            ElseIf c <> 10 Then
                command.Append(ChrW(c))
            End If
            c = Console.In.Read()
        End While
    End Sub

    Function Answer(ByVal sCommand As String) As String
        Dim n As Integer
        Dim bNumber = Integer.TryParse(sCommand.Substring(Math.Min(5, sCommand.Length)), n)
        If sCommand = "76;" Then
            Return If(bReceiptOpen, "1,0,0.00,0.00", "0,0,0")
        ElseIf sCommand = "107;I" Then
            Return "P," & iLocations & "," & articles.Count
        ElseIf sCommand = "107;F" Then
            Return Find(1)
        ElseIf sCommand.StartsWith("107;F") And bNumber Then
            Return Find(n)
        ElseIf sCommand = "107;N" Then
            Return Find(iCurrent + 1)
        ElseIf sCommand.StartsWith("107;D") And bNumber Then
            Return If(articles.Remove(n), "P", "F")
        End If
        Return "F"
    End Function

    ''' <summary>Makes the first held location at or above iFrom the current one and gives its record.</summary>
    Function Find(ByVal iFrom As Integer) As String
        For Each location In articles.Keys
            If location >= iFrom Then
                iCurrent = location
                Return articles(location)
            End If
        Next
        Return "F"
    End Function

End Module

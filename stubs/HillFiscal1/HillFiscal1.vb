' Stands in for the HillFiscal1 fiscal printer library, which can't be had here: only the members
' TaldaZa calls. It sends each command, ended by CR, over the serial port and reads one reply line
' up to CR.
Imports System.IO.Ports

Public Class HillFiscal1

    Public Enum eFiscalRegisterType
        eFP600
    End Enum

    Public spFP600 As New SerialPort
    Public Property Port As String
    Public Property BaudRate As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal eType As eFiscalRegisterType, ByVal sName As String, ByVal sPort As String, ByVal iBaudRate As Integer)
        Port = sPort
        BaudRate = iBaudRate
    End Sub

    ''' <summary>Opens the port, sends the command, reads the reply and closes the port.</summary>
    Public Function UserCommandFP600(ByVal sCommand As String) As SortedList(Of Integer, FPCommands)
        Try
            Return UserCommandFP600_PortOpened(sCommand)
        Finally
            ClosePort()
        End Try
    End Function

    ''' <summary>
    ''' Opens the port only when it is closed and leaves it open. sResponse of entry 1 stays Nothing
    ''' when the port can't be opened or nothing answers within the read timeout.
    ''' </summary>
    Public Function UserCommandFP600_PortOpened(ByVal sCommand As String) As SortedList(Of Integer, FPCommands)
        Dim reply As New FPCommands
        Try
            If Not spFP600.IsOpen Then
                spFP600.PortName = Port
                spFP600.BaudRate = BaudRate
                spFP600.NewLine = vbCr
                spFP600.ReadTimeout = 2000
                spFP600.Open()
            End If
            spFP600.Write(sCommand + vbCr)
            reply.sResponse = spFP600.ReadLine()
        Catch ex As Exception
        End Try
        Dim srl As New SortedList(Of Integer, FPCommands)
        srl.Add(1, reply)
        Return srl
    End Function

    Public Sub ClosePort()
        If spFP600.IsOpen Then spFP600.Close()
    End Sub

End Class

Public Class FPCommands
    Public sResponse As String
End Class

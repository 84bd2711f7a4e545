' Stand-in for the Washmaster and Shipmaster PLCs, which are devices. A plain Modbus TCP server:
' it answers read holding registers (function 3) and write multiple registers (function 16) on one
' table of registers, shared by every port it listens on, and runs no PLC program: it stores what
' is written and answers what is read. A register file with a line "handshake address" (the
' Shipmaster PLC's) also plays the PLC's part of the handshake: the handshake word 2 written at that
' address publishes the layout again (address + 3 set to 1), and the heartbeat register that the
' layout names (address + 18) counts up once a second.
' Usage: PlcStandIn <register file> <port> [<port> ...]
' The register file holds the first values, a line "address value [value ...]" giving the values
' of consecutive registers from that address; lines starting with # are comments.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module PlcStandIn
    Private registers As New Dictionary(Of Integer, UShort)
    Private handshake As Integer = -1

    Sub Main(args As String())
        For Each line In File.ReadAllLines(args(0))
            Dim words = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length < 2 OrElse words(0).StartsWith("#") Then Continue For
            If words(0) = "handshake" Then
                handshake = CInt(words(1))
                Continue For
            End If
            For i = 1 To words.Length - 1
                registers(CInt(words(0)) + i - 1) = CUShort(words(i))
            Next
        Next
        If handshake >= 0 Then
            Dim heartbeat As New Thread(AddressOf Beat)
            heartbeat.IsBackground = True
            heartbeat.Start()
        End If
        For Each port In args.Skip(1)
            Dim listener As New TcpListener(IPAddress.Loopback, CInt(port))
            listener.Start()
            Dim accepter As New Thread(Sub() Accept(listener))
            accepter.Start()
            Console.WriteLine("PLC stand-in listening on port " & port)
        Next
    End Sub

    Private Sub Beat()
        Do
            Thread.Sleep(1000)
            SyncLock registers
                Dim address = registers(handshake + 18)
                Dim value As UShort = 0
                registers.TryGetValue(address, value)
                registers(address) = CUShort((value + 1) And &HFFFF)
            End SyncLock
        Loop
    End Sub

    Private Sub Accept(listener As TcpListener)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim server As New Thread(Sub() Serve(client))
            server.IsBackground = True
            server.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim header = ReadExactly(stream, 7)
                    Dim pdu = ReadExactly(stream, (CInt(header(4)) << 8 Or header(5)) - 1)
                    Dim answer = Handle(pdu)
                    Dim frame As New List(Of Byte)(header.Take(4))
                    frame.AddRange({CByte((answer.Length + 1) >> 8), CByte((answer.Length + 1) And 255), header(6)})
                    frame.AddRange(answer)
                    stream.Write(frame.ToArray, 0, frame.Count)
                Loop
            End Using
        Catch ex As IOException
            ' The client went away.
        End Try
    End Sub

    Private Function Handle(pdu As Byte()) As Byte()
        Dim start = CInt(pdu(1)) << 8 Or pdu(2)
        Dim count = CInt(pdu(3)) << 8 Or pdu(4)
        SyncLock registers
            Select Case pdu(0)
                Case 3
                    Dim answer As New List(Of Byte) From {3, CByte(2 * count)}
                    For address = start To start + count - 1
                        Dim value As UShort = 0
                        registers.TryGetValue(address, value)
                        answer.Add(CByte(value >> 8))
                        answer.Add(CByte(value And 255))
                    Next
                    Return answer.ToArray
                Case 16
                    For i = 0 To count - 1
                        registers(start + i) = CUShort(CInt(pdu(6 + 2 * i)) << 8 Or pdu(7 + 2 * i))
                    Next
                    If start = handshake AndAlso registers(start) = 2 Then registers(handshake + 3) = 1
                    Return pdu.Take(5).ToArray
                Case Else
                    Return {CByte(pdu(0) Or &H80), 1}
            End Select
        End SyncLock
    End Function

    Private Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n = 0 Then Throw New IOException("Connection closed")
            done += n
        End While
        Return buffer
    End Function
End Module

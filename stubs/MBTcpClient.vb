' Stand-in for the PLC makers' Modbus TCP master libraries (KA.MasterInterface and
' BELNOTEC.MasterInterface), which cannot be had here. It carries only the members the program
' calls: a poll thread started by Connect reads holding registers (function 3) into the register
' area and sends its staged writes (function 16), until Close or until the connection is lost.
Imports System.Net.Sockets
Imports System.Threading

Namespace Global.KA.MasterInterface
    Public Class MBTcpClient
        ''' <summary>Set after each completed poll cycle.</summary>
        Public readyFlag As New ManualResetEvent(False)
        Private tcp As TcpClient
        Private area As HoldingRegArea
        Private transactionId As UShort
        Private writes As New Queue(Of Tuple(Of Byte, Integer, UShort()))

        ''' <summary>Raised with the error text when the connection fails or the PLC closes it; not after Close.</summary>
        Public Event ConnectionLost(err As String)

        ''' <summary>Answers Nothing when connected, and the error text when not.</summary>
        Public Function Connect(ip As String, port As Integer, timeOut As Integer) As String
            Dim client As New TcpClient
            Try
                If Not client.ConnectAsync(ip, port).Wait(timeOut) Then
                    client.Close()
                    Return "Connection to " & ip & ":" & port & " timed out"
                End If
            Catch ex As AggregateException
                client.Close()
                Return ex.InnerException.Message
            End Try
            client.ReceiveTimeout = Math.Max(timeOut, 1000)
            tcp = client
            Dim poller As New Thread(Sub() Poll(client))
            poller.IsBackground = True
            poller.Start()
            Return Nothing
        End Function

        Public Sub Close()
            Dim client = tcp
            tcp = Nothing
            If client IsNot Nothing Then client.Close()
        End Sub

        Friend Sub Attach(regArea As HoldingRegArea)
            area = regArea
        End Sub

        Friend Sub QueueWrite(slaveId As Byte, startAddress As Integer, values As UShort())
            SyncLock writes
                writes.Enqueue(Tuple.Create(slaveId, startAddress, values))
            End SyncLock
        End Sub

        Private Sub Poll(client As TcpClient)
            Do While client Is tcp
                Dim a = area
                Try
                    Dim stream = client.GetStream()
                    Do While writes.Count > 0
                        Dim w As Tuple(Of Byte, Integer, UShort())
                        SyncLock writes
                            w = writes.Peek()
                        End SyncLock
                        WriteRegisters(stream, w.Item1, w.Item2, w.Item3)
                        SyncLock writes
                            writes.Dequeue()
                        End SyncLock
                    Loop
                    If a IsNot Nothing AndAlso Not a.WriteType Then
                        Dim start = a.startAddress, count = a.nofRegs
                        Dim values = ReadRegisters(stream, a.slaveId, start, count)
                        ' A read whose area moved or was claimed for writing meanwhile is stale:
                        ' it is read again before the cycle counts as completed.
                        If a.WriteType OrElse writes.Count > 0 OrElse start <> a.startAddress OrElse count <> a.nofRegs Then Continue Do
                        Array.Copy(values, a.holdingRegs, count)
                    End If
                    If a IsNot Nothing Then a.retString = Nothing
                Catch ex As IO.IOException When client Is tcp
                    If a IsNot Nothing Then a.retString = ex.Message
                    readyFlag.Set()
                    RaiseEvent ConnectionLost(ex.Message)
                    Exit Do
                Catch ex As Exception
                    If a IsNot Nothing Then a.retString = ex.Message
                    Thread.Sleep(500)
                End Try
                readyFlag.Set()
                Thread.Sleep(50)
            Loop
        End Sub

        Private Function ReadRegisters(stream As NetworkStream, slaveId As Byte, start As Integer, count As Integer) As UShort()
            Dim answer = Transact(stream, slaveId, New Byte() {3, CByte(start >> 8), CByte(start And 255), CByte(count >> 8), CByte(count And 255)})
            Dim values(count - 1) As UShort
            For i = 0 To count - 1
                values(i) = CUShort(answer(2 + 2 * i)) << 8 Or answer(3 + 2 * i)
            Next
            Return values
        End Function

        Private Sub WriteRegisters(stream As NetworkStream, slaveId As Byte, start As Integer, values As UShort())
            Dim pdu As New List(Of Byte) From {16, CByte(start >> 8), CByte(start And 255), 0, CByte(values.Length), CByte(2 * values.Length)}
            For Each v In values
                pdu.Add(CByte(v >> 8))
                pdu.Add(CByte(v And 255))
            Next
            Transact(stream, slaveId, pdu.ToArray)
        End Sub

        ''' <summary>Sends one request PDU and answers the response PDU.</summary>
        Private Function Transact(stream As NetworkStream, slaveId As Byte, pdu As Byte()) As Byte()
            transactionId = CUShort((transactionId + 1) And &HFFFF)
            Dim frame As New List(Of Byte) From {CByte(transactionId >> 8), CByte(transactionId And 255), 0, 0, CByte((pdu.Length + 1) >> 8), CByte((pdu.Length + 1) And 255), slaveId}
            frame.AddRange(pdu)
            stream.Write(frame.ToArray, 0, frame.Count)
            Dim header = ReadExactly(stream, 7)
            Dim answer = ReadExactly(stream, (CInt(header(4)) << 8 Or header(5)) - 1)
            If (answer(0) And &H80) <> 0 Then Throw New Exception("Modbus exception " & answer(1) & " for function " & (answer(0) And &H7F))
            Return answer
        End Function

        Private Function ReadExactly(stream As NetworkStream, count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim done = 0
            While done < count
                Dim n = stream.Read(buffer, done, count - done)
                If n = 0 Then Throw New IO.IOException("Modbus connection closed")
                done += n
            End While
            Return buffer
        End Function

        ''' <summary>
        ''' The registers one client polls. While WriteType is False each poll cycle reads nofRegs
        ''' registers from startAddress into holdingRegs; while it is True the poll leaves them to
        ''' the caller, and initWrite = True sends holdingRegs(0 .. nofRegs - 1) to startAddress.
        ''' </summary>
        Public Class HoldingRegArea
            Private client As MBTcpClient
            Friend slaveId As Byte
            Public startAddress As Integer
            Public nofRegs As Integer
            Public holdingRegs(124) As UShort
            Public WriteType As Boolean
            Public retString As String

            Public Sub New(client As MBTcpClient, slaveId As Byte, startAddress As Integer, nofRegs As Integer)
                Me.client = client
                Me.slaveId = slaveId
                Me.startAddress = startAddress
                Me.nofRegs = nofRegs
                client.Attach(Me)
            End Sub

            ''' <summary>
            ''' Setting it takes the staged values and their address at once, so the write is sent
            ''' even when the caller moves the area or sets WriteType back right after.
            ''' </summary>
            Public WriteOnly Property initWrite As Boolean
                Set(value As Boolean)
                    If value Then client.QueueWrite(slaveId, startAddress, holdingRegs.Take(nofRegs).ToArray)
                End Set
            End Property
        End Class
    End Class
End Namespace

Namespace Global.BELNOTEC.MasterInterface
    Public Class MBTcpClient
        Inherits KA.MasterInterface.MBTcpClient
    End Class
End Namespace

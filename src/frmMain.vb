Imports System.Data.SQLite
Imports SuperWebSocket
Imports System.Web.HttpUtility
Imports BELNOTEC.MasterInterface
Imports System.Xml
Imports System.IO
''' <summary>
''' Opens a Modbus TCP connection when constructed and throws if it cannot, so any instance that
''' exists has connected once.
''' </summary>
Public Class ModbusManager
    Implements IDisposable
    Private WithEvents mbTcpClient As MBTcpClient     ' The Modbus Master instance
    Private regarea As MBTcpClient.HoldingRegArea
    ''' <summary>
    ''' These defaults apply when the config file has no ModbusMaster element with attributes. The
    ''' fields are untyped, so they hold the attribute strings as read.
    ''' </summary>
    Private mbSlaveId = 1
    Private mbStartAddress = 12341
    Private mbNofRegs = 2

    Private SleepTime = 2000
    Private regs As UShort()
    Private err As String
    Private isRunning As Boolean
    Private runOnceAsStart As Boolean = False

    Private cnn As SQLiteConnection
    Private mycommand As SQLiteCommand = New SQLiteCommand(cnn)
    Private st As String = ""
    Public Modbus_IP As String = "127.0.0.1"
    Public Modbus_PORT As UInt16 = 502
    Public Sub New()
        ' This must run first, because the register count, address and endpoint it loads are used
        ' by the ReDim and connect below.
        InitModbusMasterParameters()

        ' Sized for mbNofRegs entries; for example, 2 registers gives indices 0 and 1.
        ReDim regs(mbNofRegs - 1)


        initModbus(Modbus_IP, Modbus_PORT)
    End Sub
    Public Sub initModbus(ByVal ip As String, ByVal port As UInt16)
        mbTcpClient = New MBTcpClient
        regarea = New MBTcpClient.HoldingRegArea(mbTcpClient, mbSlaveId, mbStartAddress, mbNofRegs)

        st = mbTcpClient.Connect(ip, port, SleepTime)
        ' A non-Nothing result from Connect is taken as the error text.
        If (st IsNot Nothing) Then
            ' The client is closed before throwing so no partly opened connection is left behind.
            mbTcpClient.Close()
            Throw New Exception("Modbus not started. Can't connect to Washmaster PLC: " + st.ToString)
        End If
    End Sub
    Private Sub InitModbusMasterParameters()
        Dim fileName As String = Application.StartupPath & "\generalserverconf.xml"
        Dim reader As New XmlTextReader(fileName)

        ' Read each node in the file.
        Do While (reader.Read())
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    Debug.Print(" {0}='{1}'", reader.Name, reader.Value)
                    ' Every ModbusMaster element with attributes overwrites the settings, so the
                    ' last one in the file wins.
                    If reader.Name = "ModbusMaster" Then
                        If reader.HasAttributes Then
                            mbSlaveId = reader.GetAttribute("SlaveID")
                            mbStartAddress = reader.GetAttribute("StartAddress")
                            mbNofRegs = reader.GetAttribute("NumberOfRegs")
                            SleepTime = reader.GetAttribute("SleepTime")
                            Modbus_IP = reader.GetAttribute("mbmIP")
                            Modbus_PORT = reader.GetAttribute("mbmPORT")
                        End If
                    End If
            End Select
        Loop
        reader.Close()
    End Sub
    Private Sub disconnected(ByVal err As String) Handles mbTcpClient.ConnectionLost
        Console.WriteLine("Modbus connection was lost")
        regarea = Nothing
        mbTcpClient.Close()
        Me.Finalize()
        Me.Dispose()
        RaiseEvent DisposedEvent()
    End Sub
    ''' <summary>
    ''' Returns one value per register, from the start address upward. Any exception is only
    ''' printed, and the values read up to that point are returned, possibly none, so callers should
    ''' check Count.
    ''' </summary>
    Public Function getPlcData() As List(Of Integer)
        Dim i As Integer
        Dim plcDataList As New List(Of Integer)
        Try
            For i = 0 To (mbNofRegs - 1)

                plcDataList.Add(regarea.holdingRegs(i))
                If (regarea.retString IsNot Nothing) Then Debug.Print("Reading from Washmaster modbus regarea " + regarea.retString.ToString)

            Next
            Debug.Print("Reading from Washmaster modbus at address : " + regarea.startAddress.ToString)
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try

        Return plcDataList
    End Function
    Public Function getPlcDataOld() As List(Of Integer)
        Dim i As Integer
        Dim plcDataList As New List(Of Integer)

        For i = 0 To (mbNofRegs - 1)
            plcDataList.Add(regarea.holdingRegs(i))
        Next
        Return plcDataList
    End Function
    Private Sub modbusScanner(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    Public Event DisposedEvent()
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                mbTcpClient.Close()
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

''' <summary>
''' Links one client session to the controller. Its subscription is looked up by the session's hash
''' code as a string.
''' </summary>
Public Class Observer

    Public _session As WebSocketSession
    Public _controller As ConfigGUI
    Public Sub New(ByRef controller As ConfigGUI, ByRef session As WebSocketSession)
        Me._controller = controller
        Me._session = session
    End Sub


    ''' <summary>
    ''' Sends only for a stored value of exactly 1, 2, 4, 8 or 16. Any other value, or a session
    ''' with no entry, sends nothing.
    ''' </summary>
    Public Sub Update()
        If _controller.subsHash.ContainsKey(_session.GetHashCode.ToString) Then
            Debug.Print(_controller.subsHash.Item(_session.GetHashCode.ToString))
            If _controller.subsHash.Item(_session.GetHashCode.ToString) = 1 Then
                Debug.Print("Value = 1")
                _controller.sendTcmSubscriptionDataToClient(_session)
            End If
            If _controller.subsHash.Item(_session.GetHashCode.ToString) = 2 Then
                Debug.Print("Value = 2")
                _controller.sendLevelDraftSubscriptionDataToClient(_session)
            End If
            If _controller.subsHash.Item(_session.GetHashCode.ToString) = 4 Then
                Debug.Print("Value = 4")
                _controller.sendLevelTankSubscriptionDataToClient(_session)
            End If
            If _controller.subsHash.Item(_session.GetHashCode.ToString) = 8 Then
                Debug.Print("Value = 8")
                _controller.sendSmValveSubscriptionDataToClient(_session)
            End If
            If _controller.subsHash.Item(_session.GetHashCode.ToString) = 16 Then
                Debug.Print("Value = 16")
                _controller.sendSmPumpSubscriptionDataToClient(_session)
            End If
        End If
    End Sub

End Class

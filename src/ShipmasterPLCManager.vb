' Keeps a polling link to a PLC over two Modbus TCP connections that share one slave id and the
' register settings read from generalserverconf.xml. The main connection carries the header
' handshake, the per-device setup reads and any caller writes, while the aux connection carries
' the cyclic status, position, pump and signal reads. The constructor loads the settings, sizes
' the per-device arrays, connects both clients and starts a background thread running
' WorkThreadFunction. That thread reads a header block at the configured start address, writes the
' device counts back, and takes from the header the start address of every data and setup block;
' until then each address stays -1 and its poll is skipped. Every request first reprograms the
' start address and register count of its connection's shared register area, so work on the main
' connection must hold Busy (via TakeBusy) and work on the aux connection must hold BusyAux, from
' setting those values until the transfer is done.
Imports System.Threading



Public Class ShipmasterPLCManager

    Private sm_thread As Thread
    Private ret As Int16 = 0

    ''' <summary>
    ''' Loop condition of WorkThreadFunction, tested at the end of each pass and by every Continue
    ''' Do.
    ''' </summary>
    Private doWork As Boolean = True
    ''' <summary>
    ''' Guards the main register area: 0 when free, -1 while held through TakeBusy. It is an Integer
    ''' so Interlocked.CompareExchange can operate on it by reference.
    ''' </summary>
    Private mbBusy As Integer = 0
    ''' <summary>
    ''' Guards the aux register area for the status, position, pump and signal polls; it is tested
    ''' and then assigned in separate statements rather than through Interlocked.
    ''' </summary>
    Private mbBusyAux As Boolean = False

    ''' <summary>
    ''' Each client owns one register area; its startAddress and nofRegs are rewritten before every
    ''' request, so the area always reflects the last request made.
    ''' </summary>
    Private mbTcpClient As KA.MasterInterface.MBTcpClient
    Private regarea As KA.MasterInterface.MBTcpClient.HoldingRegArea


    Private mbTcpClientAux As KA.MasterInterface.MBTcpClient
    Private regareaAux As KA.MasterInterface.MBTcpClient.HoldingRegArea


    'Modbus vars
    Private mbSlaveId = 1
    ''' <summary>
    ''' Defaults that apply only if the configuration has no Shipmaster element; the header block of
    ''' 19 registers that the worker reads and writes begins at mbStartAddress.
    ''' </summary>
    Private mbStartAddress As Integer = 9899
    Private mbNofRegs As Integer = 120

    ''' <summary>
    ''' SleepTime is passed as the third argument of Connect, PollTime is the sleep at the start of
    ''' every worker pass, and PollTime / PollPart is the pause after each block, e.g. 2000 / 5 =
    ''' 400 ms.
    ''' </summary>
    Private SleepTime As Integer = 1000
    Private PollTime As Integer = 2000
    Private PollPart As Integer = 5

    Private err As String
    Private st As String = ""

    ''' <summary>
    ''' Device counts stay -1 until the configuration sets them; ReDim with -1 gives empty arrays.
    ''' </summary>
    Private mNofValves As Integer = -1
    Private mNofPumps As Integer = -1

    ''' <summary>
    ''' Block start addresses and sizes come from header registers 4 to 18; -1 means not yet
    ''' reported and disables the matching poll or cache fill.
    ''' </summary>
    Private mValveSetupStart As Integer = -1
    Private mValveSetupBlockSize As Integer = -1
    Private mPumpSetupStart As Integer = -1
    Private mPumpSetupBlockSize As Integer = -1

    Private mValvesCommandStart As Integer = -1
    Private mValvesStatusStart As Integer = -1
    Private mValvesSetPosStart As Integer = -1
    Private mValvesActPosStart As Integer = -1

    Private mPumpsCommandStart As Integer = -1
    Private mPumpsStatusStart As Integer = -1
    Private mPumpsActualRevsStart As Integer = -1
    Private mPumpsActualOPresStart As Integer = -1
    Private mPumpsActualIPresStart As Integer = -1
    Private mPumpsSetpointStart As Integer = -1

    Private mSignalStart As Integer = -1

    ''' <summary>
    ''' -1 until the signal register has been seen to change, 0 while it keeps changing.
    ''' </summary>
    Private sComfail As Int16 = -1


    ''' <summary>
    ''' True once the header layout has been taken over; header register 0 reading 1 clears it so
    ''' the handshake runs again.
    ''' </summary>
    Private mInitSmPLC As Boolean
    '------------------------------------------------

    Public Modbus_IP As String = "127.0.0.1"
    ''' <summary>
    ''' Overwritten from the mbmIP, mbmPORT and mbmPORTAux attributes before the constructor
    ''' connects.
    ''' </summary>
    Public Modbus_PORT As UInt16 = 502

    Public Modbus_PORT_Aux As UInt16 = 1004

    ''' <summary>
    ''' Live values indexed from 1 up to the device count; slot 0 stays unused because ReDim(n)
    ''' creates n + 1 elements.
    ''' </summary>
    Private mValvesStatus As UInt16()
    Private mPumpsStatus As UInt16()

    Private mValvesActPos As UInt16()
    Private mPumpsActualRevs As UInt16()
    Private mPumpsActualOPres As UInt16()
    Private mPumpsActualIPres As UInt16()

    ''' <summary>
    ''' Setup records stored at their 1-based device index; the worker replaces both arrays with new
    ''' ones on every reconnect.
    ''' </summary>
    Private mValvesSetupCache() As SMSV
    Private mPumpsSetupCache() As SMSP

    ''' <summary>
    ''' mValveSetupInitIndex is the last valve index stored, so the cache fill resumes from it on
    ''' the next pass and sets the flag when it reaches NofValves.
    ''' </summary>
    Private mInitSmValveSetupData As Boolean = False
    Private mValveSetupInitIndex As Integer = 0

    Private mInitSmPumpSetupData As Boolean = False
    Private mPumpSetupInitIndex As Integer = 0

    ''' <summary>
    ''' Loads the configuration before sizing the arrays, so with NumberOfValves 42 each valve array
    ''' gets 43 slots (0 to 42). The register areas are created during connect with the configured
    ''' slave id, start address and count.
    ''' </summary>
    Public Sub New()
        Me.InitModbusMasterParameters()
        ReDim mValvesStatus(mNofValves)
        ReDim mValvesActPos(mNofValves)
        ReDim mPumpsStatus(mNofPumps)
        ReDim mPumpsActualRevs(mNofPumps)
        ReDim mPumpsActualOPres(mNofPumps)
        ReDim mPumpsActualIPres(mNofPumps)

        ReDim mValvesSetupCache(mNofValves)
        ReDim mPumpsSetupCache(mNofPumps)

        ' Either connect can throw, and then the constructor fails before the polling thread is
        ' created. A failed aux connect closes the main client as well.
        Me.initModbus(Modbus_IP, Modbus_PORT)
        Me.initModbusAux(Modbus_IP, Modbus_PORT_Aux)


        ' A background thread does not keep the process alive once the foreground threads have
        ' ended.
        sm_thread = New Thread(AddressOf WorkThreadFunction)
        sm_thread.IsBackground = True


        If sm_thread.IsAlive = False Then
            doWork = True
            sm_thread.Start()
        End If

    End Sub


    ''' <summary>
    ''' Builds a new client and a register area bound to it, then connects. A result other than
    ''' Nothing from Connect is treated as failure: the client is closed and the text is raised in
    ''' an exception.
    ''' </summary>
    Public Sub initModbus(ip As String, port As UInt16)

        Me.mbTcpClient = New KA.MasterInterface.MBTcpClient

        Me.regarea = New KA.MasterInterface.MBTcpClient.HoldingRegArea(Me.mbTcpClient, mbSlaveId, mbStartAddress, mbNofRegs)

        st = Me.mbTcpClient.Connect(ip, port, Me.SleepTime)
        If Not st Is Nothing Then
            Me.mbTcpClient.Close()
            Throw New Exception("Modbus not started. Can't connect to Shipmaster PLC: " & st.ToString)
        End If
    End Sub


    ''' <summary>
    ''' Aux counterpart of initModbus; on failure it also closes the main client, so initModbus must
    ''' have run first.
    ''' </summary>
    Public Sub initModbusAux(ip As String, port As UInt16)

        Me.mbTcpClientAux = New KA.MasterInterface.MBTcpClient

        Me.regareaAux = New KA.MasterInterface.MBTcpClient.HoldingRegArea(Me.mbTcpClientAux, mbSlaveId, mbStartAddress, mbNofRegs)

        st = Me.mbTcpClientAux.Connect(ip, port, Me.SleepTime)
        If Not st Is Nothing Then
            Me.mbTcpClientAux.Close()
            Me.mbTcpClient.Close()
            Throw New Exception("Modbus Aux not started. Can't connect to Shipmaster PLC: " & st.ToString)
        End If
    End Sub


    ''' <summary>
    ''' Reads generalserverconf.xml from the application folder and copies the attributes of each
    ''' Shipmaster element into the connection settings, device counts and timings; with several
    ''' such elements the last one wins. Conversions are implicit, so a missing numeric attribute
    ''' becomes 0 and a non-numeric one throws.
    ''' </summary>
    Private Sub InitModbusMasterParameters()


        Dim defXml As String = Application.StartupPath & "\generalserverconf.xml"

        ' Create an XmlReader
        Dim reader = New Xml.XmlTextReader(defXml)
        ' With no resolver the reader does not fetch external resources such as DTDs or entities
        ' named in the file.
        reader.XmlResolver = Nothing

        While reader.Read()
            Dim nodeType As Xml.XmlNodeType = reader.NodeType
            If nodeType = Xml.XmlNodeType.Element Then
                Debug.Print(" {0}='{1}'", reader.Name, reader.Value)

                If reader.Name = "Shipmaster" Then
                    If reader.HasAttributes Then
                        ' mbSlaveId is declared without a type, so it holds the attribute as a
                        ' string.
                        mbSlaveId = reader.GetAttribute("SlaveID")
                        mbStartAddress = reader.GetAttribute("StartAddress")
                        mbNofRegs = reader.GetAttribute("NumberOfRegs")
                        mNofValves = reader.GetAttribute("NumberOfValves")
                        mNofPumps = reader.GetAttribute("NumberOfPumps")

                        SleepTime = reader.GetAttribute("SleepTime")

                        Modbus_IP = reader.GetAttribute("mbmIP")
                        Modbus_PORT = reader.GetAttribute("mbmPORT")
                        PollTime = reader.GetAttribute("PollTime")

                        Modbus_PORT_Aux = reader.GetAttribute("mbmPORTAux")

                    End If
                End If
            End If


        End While
        reader.Close()

    End Sub


    ''' <summary>
    ''' Returns the values of the main register area as StartAdd and NofRegs currently set it; the
    ''' caller must hold Busy. It resets readyFlag, waits up to 3 s, switches the area to reading,
    ''' waits up to 3 s again and then copies holdingRegs. Exceptions are only printed, so the list
    ''' may be shorter than nofRegs or empty and callers index it inside their own Try.
    ''' </summary>
    Public Function getPlcData() As List(Of Integer)

        Dim li As New List(Of Integer)
        Dim i As Integer

        Try
            ' Reset makes the flag non-signalled, so WaitOne blocks until the flag is set again or
            ' the timeout passes, rather than returning on an earlier signal.
            Me.mbTcpClient.readyFlag.Reset()
            Me.mbTcpClient.readyFlag.WaitOne(3000)

            Me.regarea.WriteType = False

            Me.mbTcpClient.readyFlag.WaitOne(3000)
            For i = 0 To regarea.nofRegs - 1
                li.Add(regarea.holdingRegs(i))

                If Not regarea.retString Is Nothing Then
                    Debug.Print("Reading from Shipmaster modbus regarea " & regarea.retString.ToString)
                End If
            Next

            Debug.Print("Reading from Shipmaster modbus at address : " & regarea.startAddress.ToString)
            Debug.Print("Reading from Shipmaster modbus nofRegs : " & regarea.nofRegs.ToString)
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        Return li
    End Function

    ''' <summary>
    ''' Same sequence as getPlcData on the aux area, governed by BusyAux, StartAddAux and
    ''' NofRegsAux.
    ''' </summary>
    Public Function getPlcDataAux() As List(Of Integer)

        Dim li As New List(Of Integer)
        Dim i As Integer

        Try
            Me.mbTcpClientAux.readyFlag.Reset()
            Me.mbTcpClientAux.readyFlag.WaitOne(3000)

            Me.regareaAux.WriteType = False

            Me.mbTcpClientAux.readyFlag.WaitOne(3000)
            For i = 0 To regareaAux.nofRegs - 1
                li.Add(regareaAux.holdingRegs(i))

                If Not regareaAux.retString Is Nothing Then
                    Debug.Print("Reading from Shipmaster modbus regarea Aux " & regareaAux.retString.ToString)
                End If
            Next

            Debug.Print("Reading from Shipmaster modbus Aux at address : " & regareaAux.startAddress.ToString)
            Debug.Print("Reading from Shipmaster modbus Aux nofRegs : " & regareaAux.nofRegs.ToString)
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        Return li
    End Function

    Public Function getPlcDataTest(sa As UInt16, le As UInt16) As List(Of Integer)

        Dim li As New List(Of Integer)
        Return li
    End Function

    ''' <summary>
    ''' Writes one value into the main area: RegisterId is 1-based relative to the current StartAdd,
    ''' so RegisterId 1 lands in holdingRegs(0). Hold Busy while calling. An out-of-range id or any
    ''' other failure is rethrown wrapped in a new Exception; the function returns Nothing.
    ''' </summary>
    Public Function WritePlcRegister(ByVal RegisterId As Integer, ByVal RegisterValue As UInt16)
        Try
            Me.mbTcpClient.readyFlag.Reset()
            Me.mbTcpClient.readyFlag.WaitOne(3000)

            Me.regarea.WriteType = True

            Me.regarea.holdingRegs(RegisterId - 1) = RegisterValue
            ' initWrite is set only after the value is in place, and WriteType returns to False
            ' afterwards for the next read.
            Me.regarea.initWrite = True

            Me.mbTcpClient.readyFlag.WaitOne(3000)
            Me.regarea.WriteType = False
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when : " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Copies the first nofRegs entries of writeRegList into the main area and then sets initWrite;
    ''' set StartAdd and NofRegs first and hold Busy, as the worker does with 3 registers for the
    ''' handshake and 1 for the flag reset. Extra entries are ignored, a shorter list throws, and
    ''' every failure is rethrown wrapped.
    ''' </summary>
    Public Function SetPlcData(writeRegList As List(Of Integer))

        Dim i As Integer

        Try
            Me.mbTcpClient.readyFlag.Reset()

            Me.regarea.WriteType = True

            Me.mbTcpClient.readyFlag.WaitOne(3000)
            For i = 0 To regarea.nofRegs - 1
                Me.regarea.holdingRegs(i) = writeRegList(i)

                If Not Me.regarea.retString Is Nothing Then
                    Debug.Print("Writing to Shipmaster modbus regarea " & Me.regarea.retString.ToString)
                End If
            Next
            Me.regarea.initWrite = True

            Me.mbTcpClient.readyFlag.WaitOne(3000)

            Me.regarea.WriteType = False

            Debug.Print("Writing to Shipmaster modbus at address : " & Me.regarea.startAddress.ToString)
            Debug.Print("Writing to Shipmaster modbus nofRegs : " & Me.regarea.nofRegs.ToString)
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Throw New Exception("Error when : " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' The configured header address, which does not follow StartAdd as the worker moves the area
    ''' between blocks.
    ''' </summary>
    Public ReadOnly Property SetupStartAddress As Integer
        Get
            Return mbStartAddress
        End Get
    End Property

    ''' <summary>
    ''' The area keeps the address of the last request, so set it before every getPlcData,
    ''' SetPlcData or WritePlcRegister call.
    ''' </summary>
    Public Property StartAdd() As Integer
        Get
            Return regarea.startAddress
        End Get
        Set(ByVal value As Integer)
            regarea.startAddress = value
        End Set
    End Property


    ''' <summary>
    ''' Aux area address, changed by every worker poll; hold BusyAux when setting it.
    ''' </summary>
    Public Property StartAddAux() As Integer
        Get
            Return regareaAux.startAddress
        End Get
        Set(ByVal value As Integer)
            regareaAux.startAddress = value
        End Set
    End Property


    ''' <summary>
    ''' Number of registers getPlcData returns and SetPlcData writes from its list.
    ''' </summary>
    Public Property NofRegs() As Integer
        Get
            Return regarea.nofRegs
        End Get
        Set(ByVal value As Integer)
            regarea.nofRegs = value
        End Set
    End Property

    Public Property NofRegsAux() As Integer
        Get
            Return regareaAux.nofRegs
        End Get
        Set(ByVal value As Integer)
            regareaAux.nofRegs = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the count does not resize any array: all are sized in the constructor and the setup
    ''' caches again on reconnect. The handshake sends NofValves - 2 to the PLC.
    ''' </summary>
    Public Property NofValves() As Integer
        Get
            Return mNofValves
        End Get
        Set(ByVal value As Integer)
            mNofValves = value
        End Set
    End Property

    Public Property NofPumps() As Integer
        Get
            Return mNofPumps
        End Get
        Set(ByVal value As Integer)
            mNofPumps = value
        End Set
    End Property

    ''' <summary>
    ''' Setting False makes the next header check run the handshake again, with a reconnect unless
    ''' header register 0 reads 1.
    ''' </summary>
    Public Property InitPLC() As Boolean
        Get
            Return mInitSmPLC
        End Get
        Set(ByVal value As Boolean)
            mInitSmPLC = value
        End Set
    End Property

    ''' <summary>
    ''' The flag reads -1 while taken and any non-zero value sets it. Take it with TakeBusy, which
    ''' checks and sets it in one step, and set it to 0 only after taking it.
    ''' </summary>
    Public Property Busy() As Integer
        Get
            Return (mbBusy)
        End Get
        Set(ByVal Value As Integer)
            mbBusy = Value

        End Set
    End Property

    ''' <summary>
    ''' Takes the busy flag if it is free and answers whether this caller now holds it.
    ''' </summary>
    Public Function TakeBusy() As Boolean
        ' CompareExchange stores -1 only when the current value is 0 and returns the previous
        ' value, so of two callers racing for a free flag only one sees 0.
        Return Interlocked.CompareExchange(mbBusy, -1, 0) = 0
    End Function

    ''' <summary>
    ''' Exposes the Boolean mbBusyAux as an Integer: True reads as -1 and False as 0, and any
    ''' non-zero value assigned becomes True.
    ''' </summary>
    Public Property BusyAux() As Integer
        Get
            Return (mbBusyAux)
        End Get
        Set(ByVal Value As Integer)
            mbBusyAux = Value

        End Set
    End Property


    ''' <summary>
    ''' Layout values from header registers 4 to 7; each stays -1 until the PLC has reported its
    ''' layout.
    ''' </summary>
    Public ReadOnly Property ValveSetupBlockSize As Integer
        Get
            Return mValveSetupBlockSize
        End Get
    End Property

    Public ReadOnly Property ValveSetupStart As Integer
        Get
            Return mValveSetupStart
        End Get
    End Property

    Public ReadOnly Property PumpSetupBlockSize As Integer
        Get
            Return mPumpSetupBlockSize
        End Get
    End Property

    Public ReadOnly Property PumpSetupStart As Integer
        Get
            Return mPumpSetupStart
        End Get
    End Property


    ''' <summary>
    ''' The worker never reads the command and set-point block addresses; they are stored only for
    ''' callers.
    ''' </summary>
    Public ReadOnly Property ValvesCommandStart As Integer
        Get
            Return mValvesCommandStart
        End Get
    End Property

    Public ReadOnly Property ValvesStatusStart As Integer
        Get
            Return mValvesStatusStart
        End Get
    End Property

    Public ReadOnly Property ValvesActPosStart As Integer
        Get
            Return mValvesActPosStart
        End Get
    End Property

    Public ReadOnly Property ValvesSetPosStart As Integer
        Get
            Return mValvesSetPosStart
        End Get
    End Property

    Public ReadOnly Property PumpsCommandStart As Integer
        Get
            Return mPumpsCommandStart
        End Get
    End Property

    Public ReadOnly Property PumpsStatusStart As Integer
        Get
            Return mPumpsStatusStart
        End Get
    End Property
    ''' <summary>
    ''' Returns the array the worker writes into, not a copy, so a reader sees its values change
    ''' between calls.
    ''' </summary>
    Public ReadOnly Property PumpsStatus As UInt16()
        Get
            Return mPumpsStatus
        End Get
    End Property

    Public ReadOnly Property ValvesStatus As UInt16()
        Get
            Return mValvesStatus
        End Get
    End Property

    Public ReadOnly Property ValvesActPos As UInt16()
        Get
            Return mValvesActPos
        End Get
    End Property


    Public ReadOnly Property PumpsActualRevsStart As Integer
        Get
            Return mPumpsActualRevsStart
        End Get
    End Property

    Public ReadOnly Property PumpsActualOPresStart As Integer
        Get
            Return mPumpsActualOPresStart
        End Get
    End Property

    Public ReadOnly Property PumpsActualIPresStart As Integer
        Get
            Return mPumpsActualIPresStart
        End Get
    End Property

    Public ReadOnly Property PumpsSetpointStart As Integer
        Get
            Return mPumpsSetpointStart
        End Get
    End Property

    Public ReadOnly Property PumpsActualRevs As UInt16()
        Get
            Return mPumpsActualRevs
        End Get
    End Property

    Public ReadOnly Property PumpsActualOPres As UInt16()
        Get
            Return mPumpsActualOPres
        End Get
    End Property

    Public ReadOnly Property PumpsActualIPres As UInt16()
        Get
            Return mPumpsActualIPres
        End Get
    End Property

    ''' <summary>
    ''' 0 while the signal register is seen changing; -1 at start and after three checks in a row
    ''' with no change, a busy aux area or a read error.
    ''' </summary>
    Public ReadOnly Property ComFail As Int16
        Get
            Return sComfail
        End Get
    End Property

    ''' <summary>
    ''' Overwrites one cached valve status; idx must lie within the array sized at construction, and
    ''' the next valve status poll writes the PLC value back over indices 1 to NofValves - 2.
    ''' Returns Nothing.
    ''' </summary>
    Public Function setSingleValveStatus(idx As Integer, status As Integer)

        mValvesStatus(idx) = status


    End Function

    ''' <summary>
    ''' A reconnect assigns a new array, so a reference taken earlier keeps the old, possibly partly
    ''' filled cache.
    ''' </summary>
    Public ReadOnly Property ValvesSetupCache As SMSV()
        Get
            Return mValvesSetupCache
        End Get
    End Property

    Public ReadOnly Property PumpsSetupCache As SMSP()
        Get
            Return mPumpsSetupCache
        End Get
    End Property



    ''' <summary>
    ''' Each pass sleeps PollTime, runs the header handshake about every 10 s, polls every reported
    ''' block over the aux connection, adds one more valve and one more pump setup record, and
    ''' checks the signal register about every 3 s. Any Continue Do, taken whenever a flag is held
    ''' elsewhere, skips the rest of that pass, including its later blocks and counters.
    ''' </summary>
    Public Sub WorkThreadFunction()
        Dim cnt As Integer
        Dim ComDevCnt As Integer
        Dim ComFailCnt As Integer
        ' Starting at 0 means a signal register that never leaves 0 never clears ComFail.
        Dim OldSignal As Integer = 0

        cnt = 0
        ComDevCnt = 0
        ComFailCnt = 0

        Thread.Sleep(PollTime)
        Do

            Thread.Sleep(PollTime)
            cnt += 1
            ' Counts passes, not time: with PollTime 2000 the handshake runs every 5th pass (5 *
            ' 2000 = 10000), and the pauses inside each pass make the real interval longer.
            If cnt * PollTime >= 10000 Then
                cnt = 0
                'get valve status
                If Not TakeBusy() Then
                    Continue Do
                End If

                Dim valvestatus As New List(Of Integer)

                Try

                    ' Reads header registers 0 to 18; this one snapshot later decides the
                    ' reconnect and supplies the layout in registers 4 to 18.
                    Me.StartAdd = Me.mbStartAddress
                    Me.NofRegs = 19
                    valvestatus = Me.getPlcData

                    Debug.Print(valvestatus(0).ToString)
                    ' Register 0 equal to 1 forces a new handshake without a reconnect.
                    If valvestatus(0) = 1 Then
                        Me.mInitSmPLC = False
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    Debug.Print("Error. Could not get data from smplc.")
                End Try
                mbBusy = 0

                If (Me.mInitSmPLC = False) Then
                    ' Runs when the header read failed or register 0 was not 1. It reloads the
                    ' configuration so changed addresses and counts take effect, reconnects both
                    ' clients, and empties the setup caches so they are filled again from index 1.
                    If Not (valvestatus.Count > 0 AndAlso valvestatus(0) = 1) Then
                        Try
                            Me.InitModbusMasterParameters()
                            Me.mbTcpClient.Close()
                            Me.mbTcpClientAux.Close()
                            System.Threading.Thread.Sleep(500)

                            Me.mbTcpClient.Connect(Me.Modbus_IP, Me.Modbus_PORT, Me.SleepTime)
                            Me.mbTcpClientAux.Connect(Me.Modbus_IP, Me.Modbus_PORT_Aux, Me.SleepTime)

                            Me.mInitSmValveSetupData = False
                            Me.mValveSetupInitIndex = 0
                            ReDim Me.mValvesSetupCache(mNofValves)

                            Me.mInitSmPumpSetupData = False
                            Me.mPumpSetupInitIndex = 0
                            ReDim Me.mPumpsSetupCache(mNofPumps)
                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                            Debug.Print("Error. Init failed for smplc!")
                        End Try
                    End If

                    Dim trycounter As Integer

                    Try
                        ' Up to three tries 500 ms apart to take the flag; SetPlcData errors are
                        ' only printed, and the loop exits after the first try that took the flag
                        ' whether or not the write succeeded.
                        For trycounter = 1 To 3
                            If TakeBusy() Then
                                Dim writeRegList As New List(Of Integer)
                                'Setup nof valves
                                ' Handshake block written at mbStartAddress: register 0 = 2,
                                ' register 1 = NofValves - 2, register 2 = NofPumps. With
                                ' NumberOfValves 42 and NumberOfPumps 6 it writes 2, 40, 6. The
                                ' valve polls below also read NofValves - 2 entries, so these two
                                ' counts must stay in step.
                                writeRegList.Add(2)
                                writeRegList.Add(mNofValves - 2)
                                writeRegList.Add(mNofPumps)
                                Me.NofRegs = 3
                                Me.StartAdd = Me.mbStartAddress
                                Try
                                    Me.SetPlcData(writeRegList)
                                Catch ex As Exception
                                    Debug.Print(ex.ToString)
                                End Try
                                Exit For

                            Else
                                Thread.Sleep(500)
                            End If
                        Next

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Debug.Print("Error. Could not get data from smplc.")
                    End Try

                    ' Released only when the handshake write took it; the layout is then read
                    ' and reset under the flag again.
                    If trycounter <= 3 Then mbBusy = 0

                    ' If all three tries failed, the For leaves trycounter at 4, the flag is not
                    ' released, and this TakeBusy succeeds only if the other holder has released
                    ' it in the meantime.
                    If Not TakeBusy() Then
                        Continue Do
                    End If

                    Try
                        ' Register 3 non-zero means the layout in registers 4 to 18 is ready; it
                        ' comes from the read made before this pass's handshake write. If that
                        ' read failed, the index throws and is caught, leaving the old layout in
                        ' place.
                        If valvestatus(3) Then
                            Debug.Print("DataToHMIready")
                            Me.mValveSetupStart = valvestatus(4)
                            Me.mValveSetupBlockSize = valvestatus(5)
                            Me.mPumpSetupStart = valvestatus(6)
                            Me.mPumpSetupBlockSize = valvestatus(7)
                            Me.mValvesCommandStart = valvestatus(8)
                            Me.mValvesStatusStart = valvestatus(9)
                            Me.mValvesSetPosStart = valvestatus(10)
                            Me.mValvesActPosStart = valvestatus(11)
                            Me.mPumpsCommandStart = valvestatus(12)
                            Me.mPumpsStatusStart = valvestatus(13)
                            Me.mPumpsActualRevsStart = valvestatus(14)
                            Me.mPumpsActualOPresStart = valvestatus(15)
                            Me.mPumpsActualIPresStart = valvestatus(16)
                            Me.mPumpsSetpointStart = valvestatus(17)
                            Me.mSignalStart = valvestatus(18)

                            Dim writeRegList As New List(Of Integer)

                            'reset valuestatus(3)
                            writeRegList.Add(0)
                            ' Clears header register 3 (mbStartAddress + 3); mInitSmPLC is set
                            ' before the write, so the layout counts as taken even if the clear
                            ' fails.
                            Me.NofRegs = 1
                            Me.StartAdd = Me.mbStartAddress + 3
                            mInitSmPLC = True
                            Try
                                Me.SetPlcData(writeRegList)
                            Catch ex As Exception
                                Debug.Print(ex.ToString)
                            End Try

                        End If
                    Catch ex As Exception
                        Debug.Print(ex.ToString)

                    End Try

                    mbBusy = 0

                End If


            End If

            ' Each block below is polled only once its address is known, reads over the aux
            ' connection and copies the result into its array from index 1; a busy aux flag ends
            ' the whole pass.
            If Me.mValvesStatusStart > -1 Then
                Try
                    If mbBusyAux Then
                        Continue Do
                    End If

                    Dim valvesstatus As New List(Of Integer)

                    Try

                        mbBusyAux = True
                        Me.StartAddAux = Me.mValvesStatusStart
                        ' Reads NofValves - 2 registers, e.g. 40 for 42 valves, stored at indices
                        ' 1 to 40; at 120 valves or more the count keeps whatever the previous aux
                        ' request set.
                        If Me.mNofValves < 120 Then
                            Me.NofRegsAux = Me.mNofValves - 2
                        End If
                        valvesstatus = Me.getPlcDataAux
                        For i = 1 To Me.mNofValves - 2
                            Me.mValvesStatus(i) = valvesstatus(i - 1)
                        Next

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Debug.Print("Error. Could not get data from smplc.")
                    End Try
                    mbBusyAux = False

                Catch ex As Exception
                    Debug.Print(ex.ToString)

                End Try

                ' The division yields a Double that is converted to Integer for Sleep: 2000 / 5 =
                ' 400 ms.
                Thread.Sleep(PollTime / PollPart)
            End If

            If Me.mValvesActPosStart > -1 Then
                Try
                    If mbBusyAux Then
                        Continue Do
                    End If

                    Dim valvesactpos As New List(Of Integer)

                    Try

                        mbBusyAux = True
                        ' Same count rule as the status poll, so both valve arrays cover indices 1
                        ' to NofValves - 2.
                        Me.StartAddAux = Me.mValvesActPosStart
                        If Me.mNofValves < 120 Then
                            Me.NofRegsAux = Me.mNofValves - 2
                        End If
                        valvesactpos = Me.getPlcDataAux
                        For i = 1 To Me.mNofValves - 2
                            Me.mValvesActPos(i) = valvesactpos(i - 1)
                        Next

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Debug.Print("Error. Could not get data from smplc.")
                    End Try
                    mbBusyAux = False

                Catch ex As Exception
                    Debug.Print(ex.ToString)

                End Try

                Thread.Sleep(PollTime / PollPart)
            End If


            If Me.mPumpsStatusStart > -1 Then
                Try
                    If mbBusyAux Then
                        Continue Do
                    End If

                    Dim pumpsstatus As New List(Of Integer)

                    Try

                        mbBusyAux = True
                        Me.StartAddAux = Me.mPumpsStatusStart
                        ' Pump blocks read NofPumps registers, e.g. 6 pumps fill indices 1 to 6;
                        ' the same rule applies to the three pump polls that follow.
                        If Me.mNofPumps < 120 Then
                            Me.NofRegsAux = Me.mNofPumps
                        End If
                        pumpsstatus = Me.getPlcDataAux
                        For i = 1 To Me.mNofPumps
                            Me.mPumpsStatus(i) = pumpsstatus(i - 1)
                        Next

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Debug.Print("Error. Could not get data from smplc.")
                    End Try
                    mbBusyAux = False

                Catch ex As Exception
                    Debug.Print(ex.ToString)

                End Try

                Thread.Sleep(PollTime / PollPart)
            End If

            If Me.mPumpsActualRevsStart > -1 Then
                Try
                    If mbBusyAux Then
                        Continue Do
                    End If

                    Dim pumpsactualrevs As New List(Of Integer)

                    Try

                        mbBusyAux = True
                        Me.StartAddAux = Me.mPumpsActualRevsStart
                        If Me.mNofPumps < 120 Then
                            Me.NofRegsAux = Me.mNofPumps
                        End If
                        pumpsactualrevs = Me.getPlcDataAux
                        For i = 1 To Me.mNofPumps
                            Me.mPumpsActualRevs(i) = pumpsactualrevs(i - 1)
                        Next

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Debug.Print("Error. Could not get data from smplc.")
                    End Try
                    mbBusyAux = False

                Catch ex As Exception
                    Debug.Print(ex.ToString)

                End Try

                Thread.Sleep(PollTime / PollPart)
            End If

            If Me.mPumpsActualOPresStart > -1 Then
                Try
                    If mbBusyAux Then
                        Continue Do
                    End If

                    Dim pumpsactualores As New List(Of Integer)

                    Try

                        mbBusyAux = True
                        Me.StartAddAux = Me.mPumpsActualOPresStart
                        If Me.mNofPumps < 120 Then
                            Me.NofRegsAux = Me.mNofPumps
                        End If
                        pumpsactualores = Me.getPlcDataAux
                        For i = 1 To Me.mNofPumps
                            Me.mPumpsActualOPres(i) = pumpsactualores(i - 1)
                        Next

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Debug.Print("Error. Could not get data from smplc.")
                    End Try
                    mbBusyAux = False

                Catch ex As Exception
                    Debug.Print(ex.ToString)

                End Try

                Thread.Sleep(PollTime / PollPart)
            End If

            If Me.mPumpsActualIPresStart > -1 Then
                Try
                    If mbBusyAux Then
                        Continue Do
                    End If

                    Dim pumpsactualires As New List(Of Integer)

                    Try

                        mbBusyAux = True
                        Me.StartAddAux = Me.mPumpsActualIPresStart
                        If Me.mNofPumps < 120 Then
                            Me.NofRegsAux = Me.mNofPumps
                        End If
                        pumpsactualires = Me.getPlcDataAux
                        For i = 1 To Me.mNofPumps
                            Me.mPumpsActualIPres(i) = pumpsactualires(i - 1)
                        Next

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        Debug.Print("Error. Could not get data from smplc.")
                    End Try
                    mbBusyAux = False

                Catch ex As Exception
                    Debug.Print(ex.ToString)

                End Try

                Thread.Sleep(PollTime / PollPart)
            End If

            If Not Me.mInitSmValveSetupData Then

                ' Reads one valve setup block per pass over the main connection and releases Busy
                ' in between.
                If Me.mValveSetupStart > -1 And Me.mNofValves > 0 Then
                    Debug.Print("Populating valves cache.")
                    Try
                        If Not TakeBusy() Then
                            Continue Do
                        End If

                        Dim valvesetup As New List(Of Integer)


                        Try
                            ' The index is advanced before the read and stepped back on failure,
                            ' so a failed block is retried on a later pass. Block n starts at
                            ' ValveSetupStart + (n - 1) * ValveSetupBlockSize, e.g. start 500,
                            ' size 16 and n = 3 give 532.
                            mValveSetupInitIndex += 1
                            Me.StartAdd = Me.mValveSetupStart + ((mValveSetupInitIndex - 1) * mValveSetupBlockSize)
                            Me.NofRegs = Me.mValveSetupBlockSize
                            valvesetup = Me.getPlcData
                            Dim sv As New SMSV
                            ' Fields 0 to 15 are used, so a block size below 16 makes this
                            ' indexing throw and the block is retried.
                            sv.id = valvesetup(0)
                            sv.type = valvesetup(1)
                            sv.subType = valvesetup(2)
                            sv.errorTimeout = valvesetup(3)
                            sv.settlingTimeOpen = valvesetup(4)
                            sv.settlingTimeClose = valvesetup(5)
                            sv.gain = valvesetup(6)
                            sv.offset = valvesetup(7)
                            sv.openTime = valvesetup(8)
                            sv.closeTime = valvesetup(9)

                            sv.lsOpenHwAddr = valvesetup(10)
                            sv.lsCloseHwAddr = valvesetup(11)
                            sv.getPositionHwAddr = valvesetup(12)

                            sv.solOpenHwAddr = valvesetup(13)
                            sv.solCloseHwAddr = valvesetup(14)
                            sv.setPositionHwAddr = valvesetup(15)

                            mValvesSetupCache(mValveSetupInitIndex) = sv

                            Debug.Print("INDEX VALVE " & mValveSetupInitIndex)
                            ' Filling stops once index NofValves is stored; a reconnect clears the
                            ' flag and starts again at index 1.
                            If mValveSetupInitIndex = mNofValves Then
                                mInitSmValveSetupData = True
                            End If


                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                            Debug.Print("Error. Could not get data from smplc.")
                            mValveSetupInitIndex -= 1
                        End Try
                        mbBusy = 0

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        mValveSetupInitIndex -= 1
                    End Try

                    Thread.Sleep(PollTime / PollPart)
                End If
            End If

            If Not Me.mInitSmPumpSetupData Then

                ' Same one-block-per-pass scheme for pumps, using PumpSetupStart and
                ' PumpSetupBlockSize.
                If Me.mPumpSetupStart > -1 And Me.mNofPumps > 0 Then
                    Debug.Print("Populating pumps cache.")
                    Try
                        If Not TakeBusy() Then
                            Continue Do
                        End If

                        Dim pumpsetup As New List(Of Integer)


                        Try
                            mPumpSetupInitIndex += 1
                            Me.StartAdd = Me.mPumpSetupStart + ((mPumpSetupInitIndex - 1) * mPumpSetupBlockSize)
                            Me.NofRegs = mPumpSetupBlockSize
                            pumpsetup = Me.getPlcData
                            Dim sp As New SMSP

                            ' Fields 0 to 20 are used, so a pump block size below 21 throws and
                            ' the block is retried.
                            sp.id = pumpsetup(0)
                            sp.type = pumpsetup(1)
                            sp.subType = pumpsetup(2)
                            sp.errorTimeout = pumpsetup(3)

                            sp.gainGeneral = pumpsetup(4)
                            sp.offsetGeneral = pumpsetup(5)

                            sp.emeStopHwAddr = pumpsetup(6)
                            sp.setRevsHwAddr = pumpsetup(7)
                            sp.increaseHwAddr = pumpsetup(8)
                            sp.decreaseHwAddr = pumpsetup(9)
                            sp.getRevsHwAddr = pumpsetup(10)
                            sp.localRemHwAddr = pumpsetup(11)
                            sp.startHwAddr = pumpsetup(12)
                            sp.stopHwAddr = pumpsetup(13)

                            sp.getPressOutlHwAddr = pumpsetup(14)
                            sp.getPressInlHwAddr = pumpsetup(15)

                            sp.PIDGain = pumpsetup(16)
                            sp.PIDIntegration = pumpsetup(17)
                            sp.PIDDerivation = pumpsetup(18)

                            sp.startedHwAddr = pumpsetup(19)
                            sp.stoppedHwAddr = pumpsetup(20)

                            mPumpsSetupCache(mPumpSetupInitIndex) = sp

                            Debug.Print("INDEX PUMP " & mPumpSetupInitIndex)
                            ' This pause runs while Busy is still held, in addition to the pause
                            ' after the release.
                            Thread.Sleep(PollTime / PollPart)
                            If mPumpSetupInitIndex = mNofPumps Then
                                mInitSmPumpSetupData = True
                            End If


                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                            Debug.Print("Error. Could not get data from smplc.")
                            mPumpSetupInitIndex -= 1
                        End Try
                        mbBusy = 0

                    Catch ex As Exception
                        Debug.Print(ex.ToString)
                        mPumpSetupInitIndex -= 1
                    End Try

                    Thread.Sleep(PollTime / PollPart)
                End If
            End If

            ' Counted only on passes that reach this point: with PollTime 2000 the check runs on
            ' every 2nd such pass (2 * 2000 = 4000, which is at least 3000), and with PollTime
            ' 3000 or more on every one.
            ComDevCnt += 1
            If ComDevCnt * PollTime >= 3000 Then
                ComDevCnt = 0
                'check signalcheck
                If Me.mSignalStart > -1 Then
                    Try
                        ' A busy aux area counts like an unchanged signal value.
                        If mbBusyAux Then
                            ComFailCnt = ComFailCnt + 1
                            If ComFailCnt > 2 Then
                                sComfail = -1
                                ComFailCnt = 0
                            End If
                            Continue Do
                        End If

                        Dim signal As New List(Of Integer)

                        Try

                            mbBusyAux = True
                            Me.StartAddAux = Me.mSignalStart
                            Me.NofRegsAux = 1

                            signal = Me.getPlcDataAux
                            ' A changed value sets ComFail to 0 and restarts the count; three
                            ' checks in a row without change (ComFailCnt 1, 2, 3) set it to -1 and
                            ' start the count again.
                            If signal(0) <> OldSignal Then
                                sComfail = 0
                                OldSignal = signal(0)
                                ComFailCnt = 0
                            Else
                                ComFailCnt = ComFailCnt + 1
                                If ComFailCnt > 2 Then
                                    sComfail = -1
                                    ComFailCnt = 0
                                End If
                            End If

                        Catch ex As Exception
                            Debug.Print(ex.ToString)
                            Debug.Print("Error. Could not get data from smplc.")
                            ' An empty result makes signal(0) throw and ends here, counting like
                            ' an unchanged value.
                            ComFailCnt = ComFailCnt + 1
                            If ComFailCnt > 2 Then
                                sComfail = -1
                                ComFailCnt = 0
                            End If
                        End Try
                        mbBusyAux = False
                    Catch ex As Exception
                        Debug.Print(ex.ToString)

                    End Try
                End If

                Thread.Sleep(PollTime / PollPart)
            End If

        Loop While doWork

        ' Reached once the loop test finds doWork False; the thread then ends.
        sm_thread = Nothing

    End Sub

End Class

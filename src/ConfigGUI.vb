Imports System.Threading
Imports SuperWebSocket
Imports SuperSocket.SocketEngine
Imports SuperSocket.SocketBase
Imports SuperSocket.SocketBase.Config
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Imports System.Diagnostics
Imports System.IO
Imports System.Xml

''' <summary>
''' Windows form that hosts the WebSocket server and connects its clients to DataManager. At load it
''' reads generalserverconf.xml, optionally creates the Modbus, KSL450 and Shipmaster PLC managers,
''' builds a DataManager over whichever of them started, and then starts the socket server. Each
''' incoming text message is split into a command name and a payload and passed to a DataManager
''' read or store call. Replies go back as {"setX":json} strings, and status lines reach txtLog
''' through SetText, which moves the work onto the UI thread.
''' </summary>
Public Class ConfigGUI
    ''' <summary>
    ''' Replaced on every new connection, so it refers only to the thread started for the most
    ''' recent session; ws_SessionClosed aborts whatever it refers to at that moment.
    ''' </summary>
    Dim demoThread As Thread = Nothing
    ''' <summary>
    ''' Created, wired and started by initWebsocket; stopped and cleared there when the server is
    ''' set up again, and in Form1_FormClosing.
    ''' </summary>
    Private ws As SuperWebSocket.WebSocketServer
    Dim serializer As New JavaScriptSerializer()
    ''' <summary>
    ''' Defaults that stay in force only when the config file has no Server element with attributes.
    ''' The IP text goes to SuperSocket as the listen address and the port text is converted to a
    ''' number in initWebsocket.
    ''' </summary>
    Private WebsocketServer_IP As String = "Any"
    Private WebsocketServer_PORT As String = "8089"
    ''' <summary>
    ''' Kept as strings and converted with CInt in initWebsocket; with the default zeros,
    ''' idle-session clearing stays off because both values must be at least 10.
    ''' </summary>
    Private WebsocketServer_CISI As String = "0"
    Private WebsocketServer_ISTO As String = "0"

    ''' <summary>
    ''' Every message handler and send helper below goes through this object, and each session's
    ''' Observer is registered on it; which constructor builds it depends on the device managers
    ''' that started.
    ''' </summary>
    Private dataManager As DataManager
    Private ksl As KSL450Manager
    ''' <summary>
    ''' Declared WithEvents so disp can handle its DisposedEvent; it stays Nothing unless
    ''' StartupModbusMaster is set and the ModbusManager constructor succeeds.
    ''' </summary>
    Private WithEvents mbscan As ModbusManager

    ''' <summary>
    ''' Stays Nothing unless StartupSmPLC is set and the ShipmasterPLCManager constructor succeeds;
    ''' a non-Nothing value selects the three-argument DataManager constructor.
    ''' </summary>
    Private smPLC As ShipmasterPLCManager

    Private cl_handler As cl_handler

    ''' <summary>
    ''' Set only from the Server element in InitServerParameters and read once in Form1_Load to
    ''' decide which device managers to create.
    ''' </summary>
    Private _startupmodbus As Boolean
    Private _startupksl As Boolean
    ''' <summary>
    ''' Holds only the Observer made for the latest connection; DataManager's observer list is what
    ''' keeps one per open session.
    ''' </summary>
    Private _observer As Observer
    Private _startupSmPLC As Boolean

    ''' <summary>
    ''' Maps a session's GetHashCode, as a string, to one subscription code: 1 TCM, 2 draft, 4 tank,
    ''' 8 Shipmaster valve, 16 Shipmaster pump. Form1_Load creates it after the socket server has
    ''' started. It is wrapped by Hashtable.Synchronized because socket events arrive on worker
    ''' threads, and it is Public, so other classes can read it.
    ''' </summary>
    Public subsHash As Hashtable


    ''' <summary>
    ''' Startup order matters. Configuration is read first because it sets the startup flags and
    ''' socket settings. The device managers come next so the DataManager constructor can receive
    ''' them. The socket server starts last, so incoming messages find a DataManager already built.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        'show version
        Try
            ' Shows the running assembly file's last write time, formatted
            ' year.month.day.hour.minute.second, as a build stamp in the title bar; any failure
            ' only goes to debug output, so the form still loads.
            Me.Text = Me.Text & "     version: " & System.IO.File.GetLastWriteTime(Reflection.Assembly.GetExecutingAssembly().Location).ToString("yyyy.MM.dd.HH.mm.ss")
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
       
        InitServerParameters()

        ' connectToPLC catches its own failures and leaves mbscan Nothing, so startup goes on
        ' without Modbus.
        If _startupmodbus Then
            connectToPLC()
        End If

        If _startupksl Then
            ' Built without a Try, so an exception from this constructor leaves Form1_Load before
            ' the DataManager and the socket server are created.
            ksl = New KSL450Manager()
        End If

        If _startupSmPLC Then
            ' Waits half a second before connecting, as connectToPLC does. On failure smPLC stays
            ' Nothing and the exception message is logged instead of the connection details.
            Thread.Sleep(500)
            Try
                smPLC = New ShipmasterPLCManager()
                ' Passing txtClientCount.Text as the first argument keeps the counter box
                ' unchanged, while the second argument becomes a new log line.
                SetText(txtClientCount.Text, "Shipmaster PLC connected, Ip: " & smPLC.Modbus_IP & ", Ports: " & smPLC.Modbus_PORT & ", " & smPLC.Modbus_PORT_Aux)
                btnStartServer.Enabled = False
            Catch ex As Exception
                Debug.Print(ex.ToString)
                SetText(txtClientCount.Text, ex.Message)
            End Try
        End If

        ' And evaluates all three tests. For example, Modbus on with KSL450 and Shipmaster off
        ' gives New DataManager(mbscan, Nothing). Any Shipmaster connection uses the
        ' three-argument form, even when the other two managers are Nothing.
        If ((mbscan Is Nothing) And (ksl Is Nothing) And (smPLC Is Nothing)) Then
            dataManager = New DataManager()
        ElseIf smPLC Is Nothing Then
            dataManager = New DataManager(mbscan, ksl)
        Else
            dataManager = New DataManager(mbscan, ksl, smPLC)
        End If
        'fire websocket server
        If initWebsocket(WebsocketServer_IP, WebsocketServer_PORT, WebsocketServer_CISI, WebsocketServer_ISTO) Then
            SetText("0", "Websocket server is started")
        Else
            SetText("0", "Websocket server couldn't be started")
        End If

        subsHash = Hashtable.Synchronized(New Hashtable)
    End Sub

    ''' <summary>
    ''' Builds a SuperSocket configuration from the four setting strings and stops any server
    ''' already running. It attaches the four session handlers before Start so that no event is
    ''' missed, and returns Start's result, which Form1_Load only logs.
    ''' </summary>
    Private Function initWebsocket(wsIP As String, wsPORT As String, wsCISI As String, wsISTO As String) As Boolean
        'WsServer will be initialised here and retuened 
        Dim rootConfig As New RootConfig()
        Dim wsServerConfig As New Config.ServerConfig

        wsServerConfig.Name = "SuperWebSocket"
        wsServerConfig.ServerTypeName = "SuperWebSocket"
        wsServerConfig.Ip = wsIP
        ' The port text is converted to the numeric Port property by Visual Basic's implicit
        ' conversion, so it has to hold digits.
        wsServerConfig.Port = wsPORT
        wsServerConfig.Mode = SocketMode.Tcp

        ' Idle clearing is switched on only when both settings are at least 10. For example, 30
        ' and 300 turn it on, while 0 and 0, or 5 and 300, leave SuperSocket's defaults. And runs
        ' both CInt calls, so each value has to be numeric text.
        If CInt(wsCISI) >= 10 And CInt(wsISTO) >= 10 Then
            wsServerConfig.ClearIdleSession = True
            wsServerConfig.ClearIdleSessionInterval = wsCISI
            wsServerConfig.IdleSessionTimeOut = wsISTO
        End If

        Dim socketServerFactory As New SocketServerFactory

        ' The old server is stopped before a new one is built, so the new instance can bind the
        ' same address and port.
        If (Not ws Is Nothing) Then
            'In case of server reinit we have to stop existing server.
            ws.Stop()
            ws = Nothing
        End If

        ws = New SuperWebSocket.WebSocketServer()

        ' Setup must come before Start; it applies the server configuration built above to the new
        ' instance.
        ws.Setup(rootConfig, wsServerConfig, socketServerFactory, Nothing, Nothing, Nothing, Nothing)

        AddHandler ws.NewSessionConnected, AddressOf ws_NewSessionConnected
        AddHandler ws.NewMessageReceived, AddressOf ws_NewMessageReceived
        AddHandler ws.NewDataReceived, AddressOf ws_NewDataReceived
        AddHandler ws.SessionClosed, AddressOf ws_SessionClosed

        ' True only when SuperSocket reports that the listener started.
        Return ws.Start()
    End Function

    ''' <summary>
    ''' Creates the ModbusManager after a half-second pause. An exception from its constructor is
    ''' the failure signal and is caught here, leaving mbscan Nothing. On success the start button
    ''' is disabled; disp enables it again when the manager raises DisposedEvent.
    ''' </summary>
    Private Sub connectToPLC()
        Thread.Sleep(500)
        Try
            mbscan = New ModbusManager()
            SetText(txtClientCount.Text, "PLC connected via modbus, Ip: " & mbscan.Modbus_IP & " , Port: " & mbscan.Modbus_PORT)
            ' Disabled only while a Modbus connection exists; disp reverses this.
            btnStartServer.Enabled = False
        Catch ex As Exception
            Debug.Print(ex.ToString)
            SetText(txtClientCount.Text, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when mbscan raises DisposedEvent; it logs the disconnect and turns btnStartServer back
    ''' on, undoing what connectToPLC did on success.
    ''' </summary>
    Public Sub disp() Handles mbscan.DisposedEvent
        SetText(txtClientCount.Text, "Modbus was disconnected")
        btnStartServer.Enabled = True
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btnStartServer.Click

    End Sub

    ''' <summary>
    ''' Runs on a SuperSocket thread for each new client. It logs the client address and the
    ''' session's hash code, which is the key used in subsHash. It then registers a new Observer
    ''' bound to this form and the session with dataManager.
    ''' </summary>
    Private Sub ws_NewSessionConnected(session As WebSocketSession)

        demoThread = New Thread(New ThreadStart(Sub() ThreadProcSafe()))
        demoThread.Name = "demothread"
        ' As a background thread it does not keep the process alive once the form has closed.
        demoThread.IsBackground = True
        demoThread.Start()

        ' ThreadProcSafe passes the current session count as the counter text, so the box updates
        ' on each connect.
        ThreadProcSafe("Session " + session.RemoteEndPoint.Address.ToString() + " (id: " + (session.GetHashCode).ToString + ") is connected")


        'Create this id session into Observer list as Observer ID is session ID

        _observer = New Observer(Me, session)
        ' DataManager's observer list, not _observer, keeps every session's observer;
        ' ws_SessionClosed removes it by SessionID.
        dataManager.AddObserver(_observer)
    End Sub

    ''' <summary>
    ''' Undoes ws_NewSessionConnected: it logs the disconnect, drops any subscription stored under
    ''' the session's hash code, and removes the observer by SessionID. subsHash and the observer
    ''' list are therefore keyed by two different identifiers of the same session.
    ''' </summary>
    Private Sub ws_SessionClosed(session As WebSocketSession, value As SuperSocket.SocketBase.CloseReason)
        ThreadProcSafe("Session " + session.RemoteEndPoint.Address.ToString() + " (id: " + (session.GetHashCode).ToString + ") was disconnected")

        If subsHash.ContainsKey((session.GetHashCode).ToString) Then
            subsHash.Remove((session.GetHashCode).ToString)
        End If

        ' SessionID is SuperSocket's own session identifier, not the hash code used as the
        ' subsHash key.
        dataManager.RemoveObserver(session.SessionID.ToString)

        Try
            ' Any exception from Abort is only printed, so the close handler always reaches its
            ' final debug line.
            demoThread.Abort()
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Debug.Print("Websocket session closed exception.")
        End Try
        Debug.Print("Websocket closed.")

    End Sub


    'this event should never happen
    Private Sub ws_NewDataReceived(session As WebSocketSession, e As Byte())
    End Sub

    ''' <summary>
    ''' Every client request arrives here as text shaped {"command":payload}. The handler echoes it
    ''' and splits the command name from the payload at the first colon, without a JSON parser, then
    ''' dispatches on the name. Set commands turn the payload into a typed object for a DataManager
    ''' store method. Get commands fill a typed object through a read method and reply as
    ''' {"setX":json}. Subscription commands edit subsHash, and unknown names match no Case and get
    ''' no reply beyond the echo.
    ''' </summary>
    Private Sub ws_NewMessageReceived(session As WebSocketSession, e As String)

        ' Declared outside the Select so the setTcmMac branch can still use the array after its
        ' Try block.
        Dim tcmMacs As TMMAC()


        Dim innerMsg As String = ""


        'this is danger, but there isn't any other way. Visual basic makes issues with JSON string passing
        If (e = "undefined") Then
            e = "{""error"":""some socket error - empty message""}"
            Debug.Print("socket message error - empty msg")
        End If
        'format bogus json
        session.Send("{""echo"":" + e + "}")

        ThreadProcSafe("Message received (id: " + (session.GetHashCode).ToString + "): " + e.ToString)
        ThreadProcSafe("Sending/echo back to client")


        'now jsut parse the most inner string

        Dim jsonString, firstInnerString, innerString As String
        jsonString = ""
        firstInnerString = ""
        innerString = ""
        ' Snapshot of the message. The catch blocks below overwrite e with an error object, and
        ' the comparison after the Select uses this snapshot to detect that and send the error to
        ' the client.
        jsonString = e.ToString

        ' InStr is 1-based and returns 0 when there is no colon. Worked example: for
        ' {"getTcmData":{"tcmId":"5"}}, 28 characters long, the first colon is at 14, so
        ' characters 1 to 13 give {"getTcmData" as the raw command name.
        Dim pos = InStr(jsonString, ":")

        'the first json string is inner sign. This should come from first string
        firstInnerString = Mid(jsonString, 1, Math.Max(pos - 1, 0))
        ' Quotes, colon and brace are removed but spaces are not, so the name must follow the
        ' opening brace directly; { "getTcmData" :... gives a name that matches no Case.
        firstInnerString = firstInnerString.Replace("""", "")
        firstInnerString = firstInnerString.Replace(":", "")
        firstInnerString = firstInnerString.Replace("{", "")


        ' The payload is everything after the first colon except the final character, which drops
        ' the outer closing brace. In the example it starts at 15 with length 28 - 14 - 1 = 13,
        ' giving {"tcmId":"5"}. With no colon, pos is 0 and the name is empty, so nothing matches.
        innerString = Mid(jsonString, pos + 1, Len(jsonString) - pos - 1)
        Select Case firstInnerString

            ' The payload must be a complete TCM object in JSON.
            Case "setTcmData"
                'websocket message to server/set TCM

                Dim tcm As New TCM
                ' On failure Exit Select skips storeTcmData, so a payload that does not
                ' deserialize never stores a default TCM; the same pattern guards every set
                ' command below.
                Try
                    tcm = JsonConvert.DeserializeObject(Of TCM)(innerString)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":     ""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeTcmData(tcm)

            Case "getPlcData"
                'websocket message to server/ get plc data
                sendPlcDataToClient(session)

            Case "getReportData"
                'websocket request from client/ get Report data
                sendReportDataToClient(session)

            ' A session holds at most one subscription entry. If any entry already exists, an On
            ' command leaves it unchanged, so moving from TCM to tank updates takes an Off first.
            ' Code 1 marks TCM data.
            Case "setTcmSubscriptionOn"
                Try
                    If Not subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Add((session.GetHashCode).ToString, 1)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            ' Removes the session's entry whatever code it holds, so every Off command below
            ' behaves the same and ends the session's current subscription.
            Case "setTcmSubscriptionOff"
                Try
                    If subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Remove((session.GetHashCode).ToString)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            ' Serializing and sending sit inside the Try, so on failure the client gets only the
            ' error object sent after the Select.
            Case "getTcmData"
                Dim tcm As New TCM
                Dim tcmString As String
                'websocket message to server/getTcm
                Try
                    ' With payload {"tcmId":"5"}, stripInner returns 5. A bare "5" payload also
                    ' returns 5, because it has no colon and only its quotes are removed.
                    innerString = stripInner(innerString)
                    tcm.tcmId = innerString
                    dataManager.readTcmData(tcm)
                    tcmString = JsonConvert.SerializeObject(tcm)
                    sendTcmToClient(session, tcmString)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            ' Same shape as getTcmData, but it reads live values into a TLD and replies under
            ' setTcmLiveData.
            Case "getTcmLiveData"
                Dim tld As New TLD
                Dim tldString As String
                'websocket message to server/getTcmLive
                Try
                    innerString = stripInner(innerString)
                    tld.tcmId = innerString
                    dataManager.readTcmLiveData(tld)
                    tldString = JsonConvert.SerializeObject(tld)
                    sendTcmLiveToClient(session, tldString)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            ' Takes no payload; whatever follows the command name is ignored.
            Case "iniTcmData"
                dataManager.initTcmData()

            Case "getKslTankCodes"
                'websocket message from client/getKslTankCodes
                Dim x() As String = dataManager.getKslTankCodes()


            Case "getKslTankData"
                'websocket message to server/ get KSL Tank data
                sendKslTankDataToClient(session)


            ' Code 2 marks a draft subscription; the one-entry-per-session rule from
            ' setTcmSubscriptionOn applies.
            Case "setDraftSubscriptionOn"
                Try
                    If Not subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Add((session.GetHashCode).ToString, 2)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            Case "setDraftSubscriptionOff"
                Try
                    If subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Remove((session.GetHashCode).ToString)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            ' Code 4 marks a tank subscription.
            Case "setTankSubscriptionOn"
                Try
                    If Not subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Add((session.GetHashCode).ToString, 4)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            Case "setTankSubscriptionOff"
                Try
                    If subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Remove((session.GetHashCode).ToString)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            ' Takes no payload; the reply is built by sendLevelShipDataToClient.
            Case "getShipData"
                sendLevelShipDataToClient(session)


            ' The read sits in a Try without Exit Select. If readLevelTankSettingsData fails, the
            ' reply is still sent with ltts holding its tankId and whatever else was filled,
            ' followed by the error object. The other settings and linearization getters below
            ' work the same way.
            Case "getTankSettingsData"
                Dim ltts As New LTTD
                Dim tankSettingsDataString As String
                Try
                    innerString = stripInner(innerString)
                    ltts.tankId = innerString
                    dataManager.readLevelTankSettingsData(ltts)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try
                ' The key is the matching set command's name, so a client can send the reply back
                ' unchanged as a setTankSettingsData-style request.
                tankSettingsDataString = "{""setTankSettingsData"":"
                tankSettingsDataString += JsonConvert.SerializeObject(ltts)
                tankSettingsDataString += "}"
                sendToClient(session, tankSettingsDataString)

            Case "getDraftSettingsData"
                Dim lddts As New LDTD
                Dim lddtsString As String

                Try
                    innerString = stripInner(innerString)
                    lddts.draftId = innerString
                    dataManager.readLevelDraftSettingsData(lddts)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try
                lddtsString = "{""setDraftSettingsData"":"
                lddtsString += JsonConvert.SerializeObject(lddts)
                lddtsString += "}"
                sendToClient(session, lddtsString)

            Case "getMeasuringPointsSettingsData"
                Dim lmpds As New LMPD
                Dim lmpdsString As String
                Try
                    innerString = stripInner(innerString)
                    lmpds.tankId = innerString
                    dataManager.readLevelMeasuringPointsSettingsData(lmpds)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try
                lmpdsString = "{""setMeasuringPointsSettingsData"":"
                lmpdsString += JsonConvert.SerializeObject(lmpds)
                lmpdsString += "}"
                sendToClient(session, lmpdsString)

            ' If the read throws, swd stays the new SWD made above and is still serialized and
            ' sent, followed by the error.
            Case "getSeaWaterDensity"
                Dim swd As New SWD
                Dim swdString As String
                Try
                    swd = dataManager.readLevelSeaWaterDensity()
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try
                swdString = "{""setSeaWaterDensity"":"
                swdString += JsonConvert.SerializeObject(swd)
                swdString += "}"
                sendToClient(session, swdString)

            ' Takes the whole payload as an SWD object; a parse failure skips
            ' storeLevelSeaWaterDensity.
            Case "setSeaWaterDensity"
                Dim swd As New SWD
                Try
                    swd = JsonConvert.DeserializeObject(Of SWD)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelSeaWaterDensity(swd)

            ' The sensor setters from here on all follow one rule: deserialize the payload into
            ' the named type, report and stop on failure, otherwise pass the object to its
            ' DataManager store method.
            Case "setDensity"
                Dim sdv As New SDV
                Try
                    sdv = JsonConvert.DeserializeObject(Of SDV)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDensity(sdv)

            Case "setLevelAlarm"
                Dim sla As New SLA
                Try
                    sla = JsonConvert.DeserializeObject(Of SLA)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelLevelAlarm(sla)

            Case "setLevelAlarmPct"
                Dim slap As New SLAP
                Try
                    slap = JsonConvert.DeserializeObject(Of SLAP)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelLevelAlarmPct(slap)

            ' Takes no payload; it only asks DataManager to save the current level configuration.
            Case "setSaveLevelConfiguration"
                dataManager.saveLevelConfiguration()

            Case "setTankCF"
                Dim stcf As New STCF
                Try
                    stcf = JsonConvert.DeserializeObject(Of STCF)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelTankCF(stcf)


            Case "setLevelMP"
                Dim slmp As New SLMP
                Try
                    slmp = JsonConvert.DeserializeObject(Of SLMP)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelLevelMP(slmp)

            Case "setLevelMechOffs"
                Dim slmo As New SLMO
                Try
                    slmo = JsonConvert.DeserializeObject(Of SLMO)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelLevelMechOffs(slmo)


            Case "setDensityMechOffs"
                Dim sdmo As New SDMO
                Try
                    sdmo = JsonConvert.DeserializeObject(Of SDMO)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDensityMechOffs(sdmo)

            Case "setDraftCF"
                Dim sdrcf As New SDRCF
                Try
                    sdrcf = JsonConvert.DeserializeObject(Of SDRCF)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDraftCF(sdrcf)

            Case "setDraftMP"
                Dim sdrmp As New SDRMP
                Try
                    sdrmp = JsonConvert.DeserializeObject(Of SDRMP)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDraftMP(sdrmp)


            Case "setDraftMechOffs"
                Dim sdrmo As New SDRMO
                Try
                    sdrmo = JsonConvert.DeserializeObject(Of SDRMO)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDraftMechOffs(sdrmo)

            ' The text from readLevelAlarmList becomes the quoted value of setAlarmList as is,
            ' without going through the JSON serializer.
            Case "getAlarmList"
                Dim alStr As String
                Dim alData As String
                ' Unlike the other getters this read has no Try, so an exception here leaves the
                ' handler before any reply is sent.
                alStr = dataManager.readLevelAlarmList()
                alData = "{""setAlarmList"":"
                alData += """" + alStr + """"
                alData += "}"
                sendToClient(session, alData)

            ' The alarm id is pulled out with stripInner, so {"id":"A7"} and "A7" both pass A7 to
            ' AlarmAccept.
            Case "setAlarmAccept"
                innerString = stripInner(innerString)
                dataManager.AlarmAccept(innerString)

            ' A tank id is extracted and the tables are read into a LLLT; on failure the reply is
            ' still sent, followed by the error.
            Case "getLevelLinearizationTables"
                Dim llltString As String
                Dim lllt As New LLLT
                Try
                    innerString = stripInner(innerString)
                    lllt.tankId = innerString
                    dataManager.readLevelLevelLinTab(lllt)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try
                llltString = "{""setLevelLinearizationTables"":"
                llltString += JsonConvert.SerializeObject(lllt)
                llltString += "}"
                sendToClient(session, llltString)

            Case "getDensityLinearizationTables"
                Dim ldltString As String
                Dim ldlt As New LDLT
                Try
                    innerString = stripInner(innerString)
                    ldlt.tankId = innerString
                    dataManager.readLevelDensityLinTab(ldlt)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try
                ldltString = "{""setDensityLinearizationTables"":"
                ldltString += JsonConvert.SerializeObject(ldlt)
                ldltString += "}"
                sendToClient(session, ldltString)

            Case "getDraftLinearizationTable"
                Dim ldrltString As String
                Dim ldrlt As New LDRLT
                Try
                    innerString = stripInner(innerString)
                    ldrlt.draftId = innerString
                    dataManager.readLevelDraftLinTab(ldrlt)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try
                ldrltString = "{""setDraftLinearizationTable"":"
                ldrltString += JsonConvert.SerializeObject(ldrlt)
                ldrltString += "}"
                sendToClient(session, ldrltString)

            ' The payload must be a whole LLLT object, the same shape getLevelLinearizationTables
            ' returns.
            Case "setLevelLinearizationTables"
                Dim lllt As New LLLT
                Try
                    lllt = JsonConvert.DeserializeObject(Of LLLT)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelLinTabs(lllt)

            Case "setDensityLinearizationTables"
                Dim ldlt As New LDLT
                Try
                    ldlt = JsonConvert.DeserializeObject(Of LDLT)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeDensityLinTabs(ldlt)

            Case "setDraftLinearizationTable"
                Dim ldrlt As New LDRLT
                Try
                    ldrlt = JsonConvert.DeserializeObject(Of LDRLT)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeDraftLinTab(ldrlt)

            ' Takes no payload; see sendSmPlcDataToClient for the [-1] reply on a failed read.
            Case "getSmPlcData"
                'websocket message to server/ get plc data
                sendSmPlcDataToClient(session)

            ' The payload is deserialized into SMV1 and written through storeSmPlcData only if
            ' parsing succeeds.
            Case "setSmPlcRegister"
                '"setRegister":0,"register":seg,"value":segV,"type":1

                Dim x As New SMV1
                Try
                    x = JsonConvert.DeserializeObject(Of SMV1)(innerString)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeSmPlcData(x)

            ' The payload must deserialize into TRM; storeRunningMode is skipped on failure.
            Case "setRunningMode"
                Dim trm As New TRM

                Try
                    trm = JsonConvert.DeserializeObject(Of TRM)(innerString)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeRunningMode(trm)

            ' Building and sending the reply both sit inside the Try, so on failure only the error
            ' object reaches the client.
            Case "getSmValveSetupData"
                Dim smsv As New SMSV
                Dim sm_vString As String

                Try
                    innerString = stripInner(innerString)
                    smsv.id = innerString
                    dataManager.readSmValveSetupData(smsv)
                    sm_vString = "{""setSmValveSetupData"":"
                    sm_vString += JsonConvert.SerializeObject(smsv)
                    sm_vString += "}"
                    sendToClient(session, sm_vString)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            ' The payload must be a whole SMSV object, the shape returned by getSmValveSetupData.
            Case "setSmValveSetupData"
                Dim smsv As New SMSV
                Try
                    smsv = JsonConvert.DeserializeObject(Of SMSV)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeSmValveSetupData(smsv)

            Case "setSmValveRuntimeData"
                Dim smrv As New SMRV
                Try
                    smrv = JsonConvert.DeserializeObject(Of SMRV)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeSmValveRuntimeData(smrv)

            ' Code 8 marks a Shipmaster valve subscription.
            Case "setSmValveSubscriptionOn"
                Try
                    If Not subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Add((session.GetHashCode).ToString, 8)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            ' Removes any entry the session holds, not only a valve subscription.
            Case "setSmValveSubscriptionOff"
                Try
                    If subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Remove((session.GetHashCode).ToString)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            Case "getSmPumpSetupData"
                Dim smsp As New SMSP
                Dim sm_pString As String

                Try
                    innerString = stripInner(innerString)
                    smsp.id = innerString
                    dataManager.readSmPumpSetupData(smsp)
                    sm_pString = "{""setSmPumpSetupData"":"
                    sm_pString += JsonConvert.SerializeObject(smsp)
                    sm_pString += "}"
                    sendToClient(session, sm_pString)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            Case "setSmPumpSetupData"
                Dim smsp As New SMSP
                Try
                    smsp = JsonConvert.DeserializeObject(Of SMSP)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeSmPumpSetupData(smsp)

            Case "setSmPumpRuntimeData"
                Dim smrp As New SMRP
                Try
                    smrp = JsonConvert.DeserializeObject(Of SMRP)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeSmPumpRuntimeData(smrp)

            ' Code 16 marks a Shipmaster pump subscription.
            Case "setSmPumpSubscriptionOn"
                Try
                    If Not subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Add((session.GetHashCode).ToString, 16)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            Case "setSmPumpSubscriptionOff"
                Try
                    If subsHash.ContainsKey((session.GetHashCode).ToString) Then
                        subsHash.Remove((session.GetHashCode).ToString)
                    End If

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"": ""could not serialize data""}"
                End Try

            ' Takes no payload and only calls DataManager's initSmPLC.
            Case "initSmPLC"
                dataManager.initSmPLC()

            Case "setAcceptLevelSensors"
                dataManager.AcceptLevelSensors()

            Case "getMoteData"
                sendMoteDataToClient(session)

            ' The payload must deserialize into MDO; the digital output is stored only on success.
            Case "setMoteDigitalOutput"
                Dim mdo As New MDO
                Try
                    mdo = JsonConvert.DeserializeObject(Of MDO)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeMoteDigitalOutput(mdo)


            ' The gain, offset and raw-input setters follow, each pairing one payload type with
            ' its DataManager store method.
            Case "setLevelGain"
                Dim slg As New SLG
                Try
                    slg = JsonConvert.DeserializeObject(Of SLG)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelLevelGain(slg)

            Case "setDensityGain"
                Dim sdg As New SDG
                Try
                    sdg = JsonConvert.DeserializeObject(Of SDG)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDensityGain(sdg)

            Case "setDraftGain"
                Dim sdrg As New SDRG
                Try
                    sdrg = JsonConvert.DeserializeObject(Of SDRG)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDraftGain(sdrg)

            Case "setLevelOffset"
                Dim slf As New SLF
                Try
                    slf = JsonConvert.DeserializeObject(Of SLF)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelLevelOffset(slf)

            Case "setDensityOffset"
                Dim sdf As New SDF
                Try
                    sdf = JsonConvert.DeserializeObject(Of SDF)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDensityOffset(sdf)

            Case "setDraftOffset"
                Dim sdrf As New SDRF
                Try
                    sdrf = JsonConvert.DeserializeObject(Of SDRF)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDraftOffset(sdrf)


            Case "setLevelRawInput"
                Dim slw As New SLW
                Try
                    slw = JsonConvert.DeserializeObject(Of SLW)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelLevelRawInput(slw)

            Case "setDensityRawInput"
                Dim sdw As New SDW
                Try
                    sdw = JsonConvert.DeserializeObject(Of SDW)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDensityRawInput(sdw)

            Case "setDraftRawInput"
                Dim sdrw As New SDRW
                Try
                    sdrw = JsonConvert.DeserializeObject(Of SDRW)(innerString)

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeLevelDraftRawInput(sdrw)

            Case "setMeshControl"
                Dim mcd As New MCD
                Try
                    mcd = JsonConvert.DeserializeObject(Of MCD)(innerString)
                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                dataManager.storeMeshControl(mcd)

            ' The payload must be a JSON array. Each entry is printed to debug output. A parse
            ' failure, or a null payload that makes UBound throw, lands in the catch and is
            ' reported to the client.
            Case "setTcmMac"

                Try
                    tcmMacs = JsonConvert.DeserializeObject(Of TMMAC())(innerString)
                    ' For an empty array [] UBound is -1, so the loop body never runs.
                    For i = 0 To UBound(tcmMacs)
                        Debug.Print(tcmMacs(i).tcmId.ToString + " " + tcmMacs(i).moteMac.ToString)
                    Next

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                    e = "{""error"":""could not deserialize data""}"
                    Exit Select
                End Try
                ' An empty array also fails the UBound test here, so storeTcmMac is called only
                ' with at least one entry.
                If Not tcmMacs Is Nothing Then
                    If UBound(tcmMacs) >= 0 Then
                        dataManager.storeTcmMac(tcmMacs)
                    End If
                End If

            Case "getSmAllValvesSetupData"
                'websocket message to server/ get all valves setup data
                sendAllValvesSetupDataToClient(session)

            Case "getSmAllPumpsSetupData"
                'websocket message to server/ get all pumps setup data
                sendAllPumpsSetupDataToClient(session)

            ' The handler runs on a socket thread, so showing the form, restoring it and clicking
            ' the restart button each go through Invoke on the UI thread, which waits for every
            ' step in turn.
            Case "restartManager"
                'websocket message to server/ restartApp
                Try
                    Me.Invoke(New MethodInvoker(Sub() Me.Visible = True))
                    Me.Invoke(New MethodInvoker(Sub() Me.WindowState = FormWindowState.Normal))
                    Me.Invoke(New MethodInvoker(Sub() Me.btnRestart.PerformClick()))

                Catch ex As Exception
                    Debug.Print(ex.ToString)
                End Try

        End Select
        'an error met above goes back to the client
        If e <> jsonString Then sendToClient(session, e)

    End Sub

    ''' <summary>
    ''' Pulls a bare value out of a one-field payload. It removes every quote and closing brace,
    ''' splits on colons and returns the second piece, or the whole stripped text when there is no
    ''' colon. For {"tankId":"T3"} the text becomes {tankId:T3 and the result is T3. A value
    ''' containing a colon is cut at it, and only the first field of a larger object is returned.
    ''' </summary>
    Function stripInner(strInner As String) As String
        Dim arr() As String
        Dim c As Integer
        'take out character  "
        strInner = strInner.Replace("""", "")

        'take out character  }
        strInner = strInner.Replace("}", "")

        ' The opening brace is kept, but it stays with the field name in the first piece, which is
        ' discarded.
        arr = strInner.Split(":")

        c = arr.Length
        If c >= 2 Then
            strInner = arr(1)
        End If

        Return strInner
    End Function

    ''' <summary>
    ''' Reads the KSL tank list. If the read throws, the empty list created here is kept, so the
    ''' client still gets {"setKslTankData":[]}. The send helpers below share this read-then-wrap
    ''' pattern.
    ''' </summary>
    Sub sendKslTankDataToClient(ByRef session As WebSocketSession)
        Dim ktds As New List(Of KTD)
        Dim ksltankDataString As String
        Try
            ktds = dataManager.readKslTankData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        ksltankDataString = "{""setKslTankData"":"
        ksltankDataString += JsonConvert.SerializeObject(ktds)
        ksltankDataString += "}"
        sendToClient(session, ksltankDataString)
    End Sub

    ''' <summary>
    ''' Same pattern: a failed readMoteData leaves the reply as {"setMoteData":[]}.
    ''' </summary>
    Sub sendMoteDataToClient(ByRef session As WebSocketSession)
        Dim ktds As New List(Of MRD)
        Dim moteDataString As String
        Try
            ktds = dataManager.readMoteData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        moteDataString = "{""setMoteData"":"
        moteDataString += JsonConvert.SerializeObject(ktds)
        moteDataString += "}"
        sendToClient(session, moteDataString)
    End Sub

    ''' <summary>
    ''' A failed read leaves the fresh LSHD made here to be serialized, so a reply is always sent.
    ''' </summary>
    Sub sendLevelShipDataToClient(ByRef session As WebSocketSession)
        Dim lshd As New LSHD
        Dim lshdString As String
        Try
            lshd = dataManager.readLevelShipData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        lshdString = "{""setShipData"":"
        lshdString += JsonConvert.SerializeObject(lshd)
        lshdString += "}"
        sendToClient(session, lshdString)
    End Sub

    ''' <summary>
    ''' Builds the TCM subscription reply with the same fallback: a failed read sends an empty list
    ''' under setTcmSubscriptionData.
    ''' </summary>
    Sub sendTcmSubscriptionDataToClient(ByRef session As WebSocketSession)
        Dim tcmSds As New List(Of TSD)
        Dim tcmSdsString As String
        Try
            tcmSds = dataManager.readTcmSubscriptionData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        tcmSdsString = "{""setTcmSubscriptionData"":"
        tcmSdsString += JsonConvert.SerializeObject(tcmSds)
        tcmSdsString += "}"
        sendToClient(session, tcmSdsString)
    End Sub

    ''' <summary>
    ''' Single-object variant: on failure the new LDSD is serialized as the draft subscription data.
    ''' </summary>
    Sub sendLevelDraftSubscriptionDataToClient(ByRef session As WebSocketSession)
        Dim ldsd As New LDSD
        Dim ldsdString As String
        Try
            ldsd = dataManager.readLevelDraftSubscriptionData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        ldsdString = "{""setDraftSubscriptionData"":"
        ldsdString += JsonConvert.SerializeObject(ldsd)
        ldsdString += "}"
        sendToClient(session, ldsdString)
    End Sub

    Sub sendLevelTankSubscriptionDataToClient(ByRef session As WebSocketSession)
        Dim ltSds As New List(Of LTSD)
        Dim ltSdsString As String
        Try
            ltSds = dataManager.readLevelTankSubscriptionData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        ltSdsString = "{""setTankSubscriptionData"":"
        ltSdsString += JsonConvert.SerializeObject(ltSds)
        ltSdsString += "}"
        sendToClient(session, ltSdsString)
    End Sub

    Sub sendSmValveSubscriptionDataToClient(ByRef session As WebSocketSession)
        Dim svSds As New List(Of SVSD)
        Dim svSdsString As String
        Try
            svSds = dataManager.readSmValveSubscriptionData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        svSdsString = "{""setSmValveSubscriptionData"":"
        svSdsString += JsonConvert.SerializeObject(svSds)
        svSdsString += "}"
        sendToClient(session, svSdsString)
    End Sub

    Sub sendSmPumpSubscriptionDataToClient(ByRef session As WebSocketSession)
        Dim spSds As New List(Of SPSD)
        Dim spSdsString As String
        Try
            spSds = dataManager.readSmPumpSubscriptionData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        spSdsString = "{""setSmPumpSubscriptionData"":"
        spSdsString += JsonConvert.SerializeObject(spSds)
        spSdsString += "}"
        sendToClient(session, spSdsString)
    End Sub

    ''' <summary>
    ''' Report rows are read as a list of VRD; a failure sends an empty list under setReportData.
    ''' </summary>
    Sub sendReportDataToClient(ByRef session As WebSocketSession)
        Dim vrds As New List(Of VRD)
        Dim reportDataString As String
        Try
            vrds = dataManager.readReportData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        reportDataString = "{""setReportData"":"
        reportDataString += JsonConvert.SerializeObject(vrds)
        reportDataString += "}"
        sendToClient(session, reportDataString)
    End Sub

    ''' <summary>
    ''' The register values are sent as a JSON array of integers under setPlcData.
    ''' </summary>
    Sub sendPlcDataToClient(ByRef session As WebSocketSession)

        Dim iList As New List(Of Integer)
        Dim plcDataString As String
        Try
            iList = dataManager.getPlcData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
            ' A failed read leaves iList as the empty list made above, so adding -1 gives the
            ' reply {"setPlcData":[-1]}, which is distinct from an empty successful read.
            iList.Add(-1)
        End Try

        plcDataString = "{""setPlcData"":"
        plcDataString += JsonConvert.SerializeObject(iList)

        plcDataString += "}"

        sendToClient(session, plcDataString)

    End Sub

    ''' <summary>
    ''' Same as sendPlcDataToClient for the Shipmaster PLC; a failure replies {"setSmPlcData":[-1]}.
    ''' </summary>
    Sub sendSmPlcDataToClient(ByRef session As WebSocketSession)

        Dim iList As New List(Of Integer)
        Dim smPlcDataString As String
        Try
            iList = dataManager.getSmPlcData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
            iList.Add(-1)
        End Try

        smPlcDataString = "{""setSmPlcData"":"
        smPlcDataString += JsonConvert.SerializeObject(iList)

        smPlcDataString += "}"

        sendToClient(session, smPlcDataString)

    End Sub

    ''' <summary>
    ''' InnerString must already be serialized JSON; it is inserted as is under setTcmData.
    ''' </summary>
    Sub sendTcmToClient(ByRef session As WebSocketSession, InnerString As String)
        Dim tcmString = "{""setTcmData"":"
        tcmString += InnerString
        tcmString += "}"
        sendToClient(session, tcmString)
    End Sub

    Sub sendTcmLiveToClient(ByRef session As WebSocketSession, InnerString As String)
        Dim tldString = "{""setTcmLiveData"":"
        tldString += InnerString
        tldString += "}"
        sendToClient(session, tldString)
    End Sub

    ''' <summary>
    ''' Every reply in this class passes through here to the one session that asked.
    ''' </summary>
    Sub sendToClient(ByRef session As WebSocketSession, msg As String)

        session.Send(msg)

    End Sub

    ''' <summary>
    ''' A failure sends an empty list under setSmAllValvesSetupData.
    ''' </summary>
    Sub sendAllValvesSetupDataToClient(ByRef session As WebSocketSession)
        Dim allSmVs As New List(Of SMSV)
        Dim sm_vsString As String

        Try
            allSmVs = dataManager.readAllValvesSetupData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try

        sm_vsString = "{""setSmAllValvesSetupData"":"
        sm_vsString += JsonConvert.SerializeObject(allSmVs)
        sm_vsString += "}"
        sendToClient(session, sm_vsString)

    End Sub

    Sub sendAllPumpsSetupDataToClient(ByRef session As WebSocketSession)
        Dim allSmPs As New List(Of SMSP)
        Dim sm_psString As String

        Try
            allSmPs = dataManager.readAllPumpsSetupData()
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try

        sm_psString = "{""setSmAllPumpsSetupData"":"
        sm_psString += JsonConvert.SerializeObject(allSmPs)
        sm_psString += "}"
        sendToClient(session, sm_psString)

    End Sub

    ''' <summary>
    ''' Sends the same text to every session open on ws, whatever its subscription; ws must already
    ''' have been created by initWebsocket.
    ''' </summary>
    Sub sendToAllClients(ByVal mess As String)
        For Each session As WebSocketSession In ws.GetAllSessions
            session.Send(mess)
        Next
    End Sub


    ''' <summary>
    ''' Its signature matches SetText so that SetText can pass itself to Invoke.
    ''' </summary>
    Private Delegate Sub SetTextCallback(ByVal [text] As String, ByVal [text2] As String)

    ''' <summary>
    ''' The first argument replaces the counter box, and the second becomes a timestamped log line.
    ''' It is called both from socket threads and from the UI thread. Off the UI thread it calls
    ''' itself again through Invoke, which blocks the caller until the UI thread has run it.
    ''' </summary>
    Private Sub SetText(ByVal [text] As String, ByVal [text2] As String)
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.txtClientCount.InvokeRequired Then
            ' Re-entering SetText on the UI thread takes the Else branch, so the update happens
            ' exactly once.
            Dim d As New SetTextCallback(AddressOf SetText)
            Me.Invoke(d, New Object() {[text], [text2]})
        Else

            txtClientCount.Text = [text]
            ' The timestamp uses a two-digit year and a 24-hour clock, for example 5 digits of
            ' date, a space, then hours, minutes and seconds.
            Dim ser As String = "[" + DateTime.Now.ToString("yyMMdd HH:mm:ss") + "] -- " + [text2]

            '' this part implements a circular buffer for log text
            Dim lines = txtLog.Lines.ToList()
            ' The newest line goes first. Once the log passes 200 lines the oldest is dropped: 200
            ' lines plus one new line gives 201, and removing the last brings it back to 200. Only
            ' one line is removed, which keeps the cap because each call adds exactly one.
            lines.Insert(0, ser)
            If lines.Count > 200 Then
                lines.RemoveAt(lines.Count - 1)
            End If
            txtLog.Lines = lines.ToArray()

        End If
    End Sub

    ''' <summary>
    ''' Logs text with the live session count as the counter value; empty text does nothing. It
    ''' reads ws, which exists once Form1_Load has run initWebsocket.
    ''' </summary>
    Private Sub ThreadProcSafe(Optional ByVal [text] As String = "")

        If (text <> "") Then
            SetText(ws.SessionCount.ToString, text)

        End If


    End Sub

    ''' <summary>
    ''' Reads generalserverconf.xml from the executable's folder as a stream and looks at every
    ''' element named Server that has attributes. Later Server elements overwrite earlier ones. A
    ''' missing attribute gives Nothing from GetAttribute, which replaces the default held in the
    ''' field.
    ''' </summary>
    Private Sub InitServerParameters()

        Dim appPath As String = Application.StartupPath + "\generalserverconf.xml"

        Dim xmlReader As XmlTextReader = New XmlTextReader(appPath)
        ' With XmlResolver set to Nothing, the reader does not resolve external resources, such as
        ' DTDs, that the file refers to.
        xmlReader.XmlResolver = Nothing


        ' Nodes are visited in document order; only element nodes are checked.
        While (xmlReader.Read())

            Select Case xmlReader.NodeType


                Case XmlNodeType.Element
                    If (xmlReader.Name = "Server") Then
                        If (xmlReader.HasAttributes) Then
                            WebsocketServer_IP = xmlReader.GetAttribute("wsIP")
                            WebsocketServer_PORT = xmlReader.GetAttribute("wsPORT")
                            WebsocketServer_CISI = xmlReader.GetAttribute("wsClearIdleSessionInterval")
                            WebsocketServer_ISTO = xmlReader.GetAttribute("wsIdleSessionTimeOut")
                            ' The attribute text becomes a Boolean through Visual Basic's implicit
                            ' conversion, so values such as True or False are expected.
                            _startupmodbus = xmlReader.GetAttribute("StartupModbusMaster")
                            _startupksl = xmlReader.GetAttribute("StartupKSL450")
                            _startupSmPLC = xmlReader.GetAttribute("StartupSmPLC")
                        End If
                    End If
            End Select
        End While
        xmlReader.Close()
    End Sub


    ''' <summary>
    ''' Stopping ws here frees the port when the form closes, including the close that
    ''' Application.Restart causes.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not ws Is Nothing Then
            ws.Stop()
            ws = Nothing
        End If
    End Sub

    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.cl_handler.sendstring.changeValue("popCargo", "test" & Now.ToShortTimeString)
    End Sub

    Private Sub txtClientCount_TextChanged(sender As Object, e As EventArgs) Handles txtClientCount.TextChanged

    End Sub

    ''' <summary>
    ''' Minimizing hides the form and shows the tray icon instead; NotifyIcon1_MouseDoubleClick
    ''' reverses this.
    ''' </summary>
    Private Sub ConfigGUI_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            Select Case Me.WindowState
                Case FormWindowState.Minimized
                    Me.Visible = False
                    NotifyIcon1.Visible = True

            End Select
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Visible is set before the window state is restored, and the tray icon is hidden again,
    ''' mirroring ConfigGUI_Resize.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Try
            Me.Visible = True

            Me.WindowState = FormWindowState.Normal
            NotifyIcon1.Visible = False

        Catch ex As Exception
            Debug.Print(ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Application.Restart closes the open forms, so FormClosing stops the server, and then starts
    ''' a new instance that reruns Form1_Load. The restartManager command reaches this handler
    ''' through PerformClick.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles btnRestart.Click
        System.Windows.Forms.Application.Restart()
    End Sub

    Private Sub Label6_Click(sender As Object, e As EventArgs) Handles Version.Click

    End Sub
End Class

' Collects tank and wash-machine values into the shared cl_data object `sendstring` and pushes
' them to web socket clients as JSON. Each dataChanged event from `sendstring` arms a one-second
' timer, and its tick broadcasts everything collected and clears it, so changes that arrive close
' together go out in one message. A newly connected session instead gets a snapshot of the current
' contents of `sendstring` without clearing them. Two SQLite readers fill `sendstring` from the
' washmaster database, each opening and closing the one shared connection. client_data is a
' separate plain value holder with a copy method.
Imports System.Web.Script.Serialization
Imports SuperWebSocket
Imports SuperSocket.SocketEngine
Imports SuperSocket.SocketBase
Imports System.Text
Imports System.Timers
Imports System.Data.SQLite


''' <summary>
''' Every property only reads or writes its backing field, with no checks or events, so any value,
''' including Nothing for the strings, is stored as given.
''' </summary>
Public Class client_data
    ' Class used for storing Modbus values
    Private m_HEStat As Short
    Private m_HHeel As Single
    Private m_TRStat As Short
    Private m_TTrim As Single
    Private m_DraftStats As Short
    Private m_DraftCorrs As Single
    Private m_Drafts As Single
    Private m_DraftCode As String
    Private m_MTStatus As Short
    Private m_MeanTemp As Single
    Private m_MaxVolume As Single
    Private m_Volume As String
    Private m_VTRef As Short
    Private m_CL_TCF As Single
    Private m_AP_LCF As Single
    Private m_DeV15C As Single
    Private m_CrgCat As String
    Private m_TLRef As Short
    Private m_TMRef As Short
    Private m_THRef As Short
    Private m_DRef As Short
    Private m_PRef As Short
    Private m_LRef As Short
    Private m_TName As String
    Private m_TankCode As String
    Private m_ElementID As String

    ' notifications
    Private m_LLA As Boolean ' low low alarm
    Private m_LA As Boolean ' low alarm
    Private m_HHA As Boolean ' high high alarm
    Private m_SessionID As String
    Private m_Jtype As String
    ''' <summary>
    ''' MemberwiseClone copies each field. All fields are value types or immutable strings, so later
    ''' setter calls on the copy never show up in the original, and the reverse also holds.
    ''' </summary>
    Public Function ShallowCopy() As client_data
        Return Me.MemberwiseClone
    End Function

    Public Property Jtype As String
        Get
            Return m_Jtype
        End Get
        Set(value As String)
            m_Jtype = value
        End Set
    End Property

    Property SessionID As String
        Get
            Return m_SessionID
        End Get
        Set(value As String)
            m_SessionID = value
        End Set
    End Property

    Property HHA() As Boolean
        Get
            Return m_HHA
        End Get
        Set(value As Boolean)
            m_HHA = value
        End Set
    End Property

    Property LA() As Boolean
        Get
            Return m_LA
        End Get
        Set(value As Boolean)
            m_LA = value
        End Set
    End Property

    Property LLA() As Boolean
        Get
            Return m_LLA
        End Get
        Set(value As Boolean)
            m_LLA = value
        End Set
    End Property

    Property ElementID() As String
        Get
            Return m_ElementID
        End Get
        Set(value As String)
            m_ElementID = value
        End Set
    End Property

    Property TankCode() As String
        Get
            Return m_TankCode
        End Get
        Set(value As String)
            m_TankCode = value
        End Set
    End Property

    Property TName() As String
        Get
            Return m_TName
        End Get
        Set(value As String)
            m_TName = value
        End Set
    End Property

    Property LRef() As Short
        Get
            Return m_LRef
        End Get
        Set(value As Short)
            m_LRef = value
        End Set
    End Property

    Property PRef() As Short
        Get
            Return m_PRef
        End Get
        Set(value As Short)
            m_PRef = value
        End Set
    End Property

    Property DRef() As Short
        Get
            Return m_DRef
        End Get
        Set(value As Short)
            m_DRef = value
        End Set
    End Property

    Property THRef() As Short
        Get
            Return m_THRef
        End Get
        Set(value As Short)
            m_THRef = value
        End Set
    End Property

    Property TMRef() As Short
        Get
            Return m_TMRef
        End Get
        Set(value As Short)
            m_TMRef = value
        End Set
    End Property

    Property TLRef() As Short
        Get
            Return m_TLRef
        End Get
        Set(value As Short)
            m_TLRef = value
        End Set
    End Property

    Property CrgCat() As String
        Get
            Return m_CrgCat
        End Get
        Set(value As String)
            m_CrgCat = value
        End Set
    End Property

    Property DeV15C() As Single
        Get
            Return m_DeV15C
        End Get
        Set(value As Single)
            m_DeV15C = value
        End Set
    End Property

    Property AP_LCF() As Single
        Get
            Return m_AP_LCF
        End Get
        Set(value As Single)
            m_AP_LCF = value
        End Set
    End Property

    Property CL_TCF() As Single
        Get
            Return m_CL_TCF
        End Get
        Set(value As Single)
            m_CL_TCF = value
        End Set
    End Property

    Property VTRef() As Short
        Get
            Return m_VTRef
        End Get
        Set(value As Short)
            m_VTRef = value
        End Set
    End Property

    Property Volume() As String
        Get
            Return m_Volume
        End Get
        Set(value As String)
            m_Volume = value
        End Set
    End Property


    Property MaxVolume() As Single
        Get
            Return m_MaxVolume
        End Get
        Set(value As Single)
            m_MaxVolume = value
        End Set
    End Property


    Property MeanTemp() As Single
        Get
            Return m_MeanTemp
        End Get
        Set(value As Single)
            m_MeanTemp = value
        End Set
    End Property

    Property MTStatus() As Short
        Get
            Return m_MTStatus
        End Get
        Set(value As Short)
            m_MTStatus = value
        End Set
    End Property


    Property DraftCode() As String
        Get
            Return m_DraftCode
        End Get
        Set(value As String)
            m_DraftCode = value
        End Set
    End Property

    Property Drafts() As Single
        Get
            Return m_Drafts
        End Get
        Set(value As Single)
            m_Drafts = value
        End Set
    End Property

    Property DraftCorrs() As Single
        Get
            Return m_DraftCorrs
        End Get
        Set(value As Single)
            m_DraftCorrs = value
        End Set
    End Property


    Property DraftStats() As Short
        Get
            Return m_DraftStats
        End Get
        Set(value As Short)
            m_DraftStats = value
        End Set
    End Property


    Property TTrim() As Single
        Get
            Return m_TTrim
        End Get
        Set(value As Single)
            m_TTrim = value
        End Set
    End Property

    Property TRStat() As Short
        Get
            Return m_TRStat
        End Get
        Set(value As Short)
            m_TRStat = value
        End Set
    End Property

    Property HHeel() As Single
        Get
            Return m_HHeel
        End Get
        Set(value As Single)
            m_HHeel = value
        End Set
    End Property


    Property HEStat() As Short
        Get
            Return m_HEStat
        End Get
        Set(value As Short)
            m_HEStat = value
        End Set
    End Property

End Class

Public Class cl_handler

    ''' <summary>
    ''' GUI object whose sendToAllClients does the broadcast. It is set once in the constructor.
    ''' </summary>
    Dim ref As ConfigGUI
    Private serializer As New JavaScriptSerializer
    ''' <summary>
    ''' Interval is 1000 ms. The timer begins disabled and runs only between a dataChanged event and
    ''' the next tick, which disables it again.
    ''' </summary>
    Private sendtimer As New Timer(1000)
    Public sendstring As New cl_data
    ''' <summary>
    ''' A single connection is shared by sendComboData and send_initial_data_from_db. Each of them
    ''' opens it at the start and closes it at the end, so their calls must not overlap, because
    ''' opening a connection that is already open fails.
    ''' </summary>
    Private cnn As New SQLiteConnection("Data Source=washmaster.s3db")
    Public mut As New Threading.Mutex()
    Public initializeReady As Boolean = False ' used to give client variables to client classThread
    ''' <summary>
    ''' Used only by sendAllValues, which resets it after each use so every printed time covers one
    ''' call.
    ''' </summary>
    Private stopWatch As Stopwatch = New Stopwatch()
    ''' <summary>
    ''' Both handlers are attached before anything can raise dataChanged. Because the timer starts
    ''' disabled, nothing is broadcast until the first change.
    ''' </summary>
    Public Sub New(ByRef ref As ConfigGUI)

        Me.ref = ref
        AddHandler sendstring.dataChanged, AddressOf SendHandler
        ' setup timer 
        AddHandler sendtimer.Elapsed, AddressOf sendTimer_
        sendtimer.Enabled = False


    End Sub

    ''' <summary>
    ''' Enabling the timer sends nothing at once. The broadcast happens at the next tick, about a
    ''' second later, so further changes in that second ride along in the same message.
    ''' </summary>
    Private Sub SendHandler()
        sendtimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Elapsed comes from System.Timers.Timer without a synchronizing object, so this runs on a
    ''' thread-pool thread, not the GUI thread. ref.sendToAllClients must cope with that.
    ''' </summary>
    Private Sub sendTimer_() ' Here the collected data is sent to clients
        ' disable since dataChanged can happen while sending
        sendtimer.Enabled = False
        ' This serializes separately from the next line, so the logged text is a second
        ' serialization, not the exact string sent. The lock keeps a change from another thread
        ' out until the sent values are cleared.
        SyncLock sendstring
            Console.WriteLine("SendTimer_" & serializer.Serialize(sendstring))
            ref.sendToAllClients(serializer.Serialize(sendstring))
            sendstring.clearValues()
        End SyncLock
    End Sub

    Public Sub sendAllValues(ByVal session As WebSocketSession)

        ' The time spent waiting for the lock is included as well as serializing and sending, so a
        ' slow broadcast in progress inflates the printed figure.
        stopWatch.Start()
        ' send new client all data read from modbus ( session_data)

        ' Only this session receives the data. The changes still pending stay for the next broadcast
        ' to every client.
        SyncLock sendstring
            ' The flag is set inside the lock before serializing, so the snapshot this session
            ' receives carries it as True.
            sendstring.isNewClientConnected = True
            session.Send(serializer.Serialize(sendstring))
        End SyncLock
        stopWatch.Stop()
        Console.WriteLine("Time to getAllValues(): " & stopWatch.ElapsedMilliseconds.ToString & " ms")
        stopWatch.Reset()

    End Sub

    ''' <summary>
    ''' Builds each list as "optionindex|name#" per row in optionindex order. For example, rows (1,
    ''' A) and (2, B) give "1|A#2|B#", with a trailing # after every entry, and an empty table gives
    ''' an empty string. Both lists are added to `sendstring` and go out with the next broadcast
    ''' rather than being sent directly.
    ''' </summary>
    Public Sub sendComboData()
        ' this function generates the dropdown lists for the program
        Dim cmnd As New SQLiteCommand(cnn)
        cnn.Open()
        cmnd.CommandText = "SELECT * FROM cargos ORDER BY optionindex ASC"
        Dim sb As New Text.StringBuilder ' Stringbuilder is used for efficient appending
        Dim sqlreader As SQLiteDataReader
        ' The reader over cargos is closed before the same command runs the washmedia query.
        sqlreader = cmnd.ExecuteReader
        While sqlreader.Read
            sb.Append(sqlreader.Item("optionindex").ToString & "|" & sqlreader.Item("name").ToString & "#")

        End While

        sendstring.addItem("popCargo", "combobox", sb.ToString())
        ' The builder is emptied so the washmedia list does not start with the cargo entries.
        sb.Clear()
        sqlreader.Close()

        cmnd.CommandText = "select * FROM washmedia ORDER BY optionindex ASC"
        Dim sbq As SQLiteDataReader
        sbq = cmnd.ExecuteReader

        While sbq.Read
            sb.Append(sbq.Item("optionindex").ToString & "|" & sbq.Item("name").ToString & "#")

        End While
        sendstring.addItem("popWash", "combobox", sb.ToString())
        sb.Clear()
        sbq.Close()
        cnn.Close()

    End Sub

    ''' <summary>
    ''' For each row of act_TCM_status, adds 20 items to `sendstring`, keyed by the row's tcmid
    ''' joined to a column suffix. For example, a tcmid of X gives keys X_washmediaid through
    ''' X_tankid, and the value is that column's text. Returns True after every row is read. Nothing
    ''' is sent from here; the items leave with the next timer broadcast or a new client's snapshot.
    ''' </summary>
    Public Function send_initial_data_from_db() As Boolean
        Try

            Dim cmnd As New System.Data.SQLite.SQLiteCommand(cnn)
            cnn.Open()
            cmnd.CommandText = "Select * from act_TCM_status"
            Dim sqlreader = cmnd.ExecuteReader


            While sqlreader.Read

                ' The middle argument ("select", "variable" or "innerHTML") varies per column and
                ' is passed through to addItem unchanged. A NULL column becomes an empty string
                ' through DBNull.ToString.
                sendstring.addItem(sqlreader.Item("tcmid") + "_washmediaid", "select", sqlreader.Item("washmediaid").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_pulsetime", "variable", sqlreader.Item("pulsetime").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_settime", "select", sqlreader.Item("settime").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_minutes_run", "innerHTML", sqlreader.Item("minutes_run").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_percent_run", "innerHTML", sqlreader.Item("percent_run").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_pitch", "variable", sqlreader.Item("pitch").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_speed", "variable", sqlreader.Item("speed").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_caseid", "variable", sqlreader.Item("caseid").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_temp_media", "variable", sqlreader.Item("temp_media").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_temp_initial", "variable", sqlreader.Item("temp_initial").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_cargo_before_id", "variable", sqlreader.Item("cargo_before_id").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_cargo_after_id", "variable", sqlreader.Item("cargo_after_id").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_isrunning", "variable", sqlreader.Item("isrunning").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_isauto", "variable", sqlreader.Item("isauto").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_ownnotes", "variable", sqlreader.Item("ownnotes").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_time_begin", "variable", sqlreader.Item("time_begin").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_time_end", "variable", sqlreader.Item("time_end").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_status", "variable", sqlreader.Item("status").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_modbus", "variable", sqlreader.Item("modbus").ToString)
                sendstring.addItem(sqlreader.Item("tcmid") + "_tankid", "variable", sqlreader.Item("tankid").ToString)

            End While
            sqlreader.Close()
            cnn.Close()
            Return True
        Catch ex As Exception
            Debug.Print(ex.ToString())
            ' Closing here lets a later call open the shared connection again after a failure
            ' partway through the read.
            cnn.Close()
            Return False
        End Try
    End Function


End Class

Imports SuperWebSocket
Imports System.Threading
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Collections.Concurrent
Imports System.Data.SQLite
''' <summary>
''' Keeps an in-memory copy of every row of the act_TCM_status SQLite table, keyed by tcmid, and
''' pushes JSON updates for those rows to WebSocket clients. add_initial_data_from_db must run first
''' to fill the Hashtable. After that, getInitialData sends one session a full snapshot of a row,
''' and handleCMD swaps in a new record. WorkThreadFunction polls one row, sends only the differing
''' fields to all clients through ConfigGUI.sendToAllClients, and writes running records back. The
''' database load and each poll hold the Mutex passed to the constructor and open and close the one
''' connection themselves, so they never overlap each other. handleCMD and getInitialData do not
''' take the Mutex.
''' </summary>
Public Class ClientThread
    Dim interval As Integer = 1500
    Public doWork As Boolean = False
    Dim cl_thread As Thread
    ''' <summary>
    ''' Maps tcmid to its client_data2 record. Every lookup in this class assumes
    ''' add_initial_data_from_db or handleCMD has stored that key; otherwise Item returns Nothing
    ''' and the next member access throws.
    ''' </summary>
    Dim cd_list As New Hashtable()
    Dim session As WebSocketSession
    ''' <summary>
    ''' Shared with the caller to serialize database access. Because a Mutex has thread affinity,
    ''' ReleaseMutex must run on the same thread that called WaitOne.
    ''' </summary>
    Public mut As Mutex
    Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
    ''' <summary>
    ''' One connection reused by every call. Each method opens it and closes it again before
    ''' releasing the Mutex, so it stays closed between calls.
    ''' </summary>
    Dim cnn As SQLiteConnection = New SQLiteConnection("Data Source=washmaster.s3db")
    Dim ref As ConfigGUI
    Dim sendtimer As System.Timers.Timer = New System.Timers.Timer(1000)
    ''' <summary>
    ''' Only stores the shared Mutex and the ConfigGUI used for broadcasting. No rows are loaded
    ''' here, so add_initial_data_from_db must be called before the other members.
    ''' </summary>
    Public Sub New(ByRef mut As Mutex, ByRef ref As ConfigGUI)
        Me.mut = mut
        Me.session = session
        Me.ref = ref
        sendtimer.Enabled = False

    End Sub
    Public Sub handleCMD(cdnew As client_data2)
        ' The Item setter adds the key if absent and replaces the stored record if present, so a
        ' repeated tcmid never throws here, unlike Hashtable.Add.
        cd_list.Item(cdnew.tcmid) = cdnew
    End Sub
    ''' <summary>
    ''' Returns True after loading every row, or False when any step throws. Either way the
    ''' connection is closed and the Mutex released.
    ''' </summary>
    Public Function add_initial_data_from_db() As Boolean
        Try
            mut.WaitOne()
            Dim Command As SQLiteCommand = New SQLiteCommand(cnn)
            cnn.Open()
            Command.CommandText = "Select * from act_TCM_status"

            Dim dr As SQLiteDataReader
            dr = Command.ExecuteReader()
            Dim cd As client_data2
            While dr.Read()
                cd = New client_data2

                cd.rowid = CType(dr("rowid"), Integer)
                cd.tcmid = CStr(dr("tcmid"))
                cd.tankid = CType(dr("tankid"), Integer)
                cd.washmediaid = CType(dr("washmediaid"), Integer)
                cd.pulsetime = CType(dr("pulsetime"), Integer)
                cd.settime = CType(dr("settime"), Integer)
                cd.minutes_run = CType(dr("minutes_run"), Integer)
                cd.percent_run = CType(dr("percent_run"), Single)
                cd.pitch = Convert.ToInt32(dr("pitch"))
                cd.speed = CStr(dr("speed"))
                cd.caseid = CType(dr("caseid"), Integer)
                cd.temp_media = CType(dr("temp_media"), Integer)
                cd.temp_initial = CType(dr("temp_initial"), Integer)
                cd.cargo_before_id = CType(dr("cargo_before_id"), Integer)
                cd.cargo_after_id = CType(dr("cargo_after_id"), Integer)
                cd.isrunning = CType(dr("isrunning"), Integer)

                cd.isauto = CType(dr("isauto"), Integer)

                ' A space is appended to the stored notes. The first WorkThreadFunction pass for
                ' this row therefore finds ownnotes different from the column, resends it, and
                ' replaces it with the raw column value.
                cd.ownnotes = CStr(dr("ownnotes") & " ")
                cd.time_begin = CStr(dr("time_begin"))
                cd.time_end = CStr(dr("time_end"))

                cd.status = CStr(dr("status"))

                ' Each freshly loaded record gets datahasChanged(False), the same call
                ' WorkThreadFunction makes after every pass.
                cd.datahasChanged(False)
                ' Add throws ArgumentException on a tcmid already present, including one loaded by
                ' an earlier call. That ends the load in the Catch with False and keeps the rows
                ' added so far.
                cd_list.Add(cd.tcmid, cd)

            End While
            Dim aa As Integer = cd_list.Count
            Console.WriteLine("cd_list.count: " & aa.ToString)
            dr.Close()
            cnn.Close()
            mut.ReleaseMutex()
            Return True
        Catch ex As Exception
            Debug.Print(ex.ToString)
            cnn.Close()
            mut.ReleaseMutex()
            Return False
        End Try
    End Function
    Public Sub startThread()
    End Sub
    Public Sub getInitialData(tcmid As String, ByRef session As WebSocketSession)
        ' Runs without the Mutex. If tcmid was never loaded, cd is Nothing and the lines below
        ' throw, which this method does not catch.
        Dim cd As client_data2 = CType(cd_list.Item(tcmid), client_data2)
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
        ' Every field, numbers included, is written as a JSON string value. Only status and
        ' ownnotes pass through JavaScriptStringEncode.
        sb.Append("{""Jtype"":""subscr"",")
        sb.AppendFormat("""tcmid"":""{0}""", cd.tcmid)
        sb.AppendFormat(",""rowid"":""{0}""", cd.rowid)
        sb.AppendFormat(",""sessionID"":""{0}""", cd.SessionID)
        sb.AppendFormat(",""minutes_run"":""{0}""", cd.minutes_run)
        sb.AppendFormat(",""percent_run"":""{0}""", cd.percent_run)
        sb.AppendFormat(",""isrunning"":""{0}""", cd.isrunning)
        sb.AppendFormat(",""status"":""{0}""", System.Web.HttpUtility.JavaScriptStringEncode(cd.status))
        sb.AppendFormat(",""washmediaid"":""{0}""", cd.washmediaid)
        sb.AppendFormat(",""pulsetime"":""{0}""", cd.pulsetime)
        sb.AppendFormat(",""settime"":""{0}""", cd.settime)
        sb.AppendFormat(",""pitch"":""{0}""", cd.pitch)
        sb.AppendFormat(",""speed"":""{0}""", cd.speed)
        sb.AppendFormat(",""caseid"":""{0}""", cd.caseid)
        sb.AppendFormat(",""temp_media"":""{0}""", cd.temp_media)
        sb.AppendFormat(",""temp_initial"":""{0}""", cd.temp_initial)
        sb.AppendFormat(",""cargo_before_id"":""{0}""", cd.cargo_before_id)
        sb.AppendFormat(",""cargo_after_id"":""{0}""", cd.cargo_after_id)
        sb.AppendFormat(",""isauto"":""{0}""", cd.isauto)
        sb.AppendFormat(",""ownnotes"":""{0}""", System.Web.HttpUtility.JavaScriptStringEncode(cd.ownnotes))
        sb.AppendFormat(",""time_begin"":""{0}""", cd.time_begin)
        sb.AppendFormat(",""time_end"":""{0}""", cd.time_end)
        sb.AppendFormat(",""tankid"":""{0}""", cd.tankid)
        sb.Append("}")
        Console.WriteLine(sb.ToString)
        ' Goes to the one requesting session only, whereas the deltas from WorkThreadFunction go
        ' to all clients.
        session.Send(sb.ToString)
    End Sub
    Public Sub WorkThreadFunction(tcmidIn As String)
        ' An empty tcmid returns before WaitOne, so there is no Mutex to release on this path.
        If tcmidIn = "" Then Exit Sub
        mut.WaitOne()
        Dim tcmid As String = tcmidIn
        Dim stopwatch As Stopwatch = New Stopwatch()
        stopwatch.Start()
        'filter out only in this thread toupdate records
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder

        Try
            ' If tcmid is not in cd_list this is Nothing, and the AppendFormat below throws into
            ' the Catch before the connection is opened.
            Dim client As client_data2 = CType(cd_list.Item(tcmid), client_data2)
            Dim sendstring As Boolean = False
            sb.Clear()
            ' The delta always starts with Jtype and tcmid, and each differing field is appended
            ' after them. If only pitch moved from 10 to 12, the message is
            ' {"Jtype":"subscr","tcmid":"<id>","pitch":"12"}.
            sb.Append("{""Jtype"":""subscr"",")
            sb.AppendFormat("""tcmid"":""{0}""", client.tcmid)
            cnn.Open()
            Dim Command As SQLiteCommand = New SQLiteCommand(cnn)
            Command.CommandText = "Select * from act_TCM_status where tcmid=@tcmid limit 1"
            Command.Parameters.AddWithValue("@tcmid", client.tcmid)
            Dim dr As SQLiteDataReader = Command.ExecuteReader()
            ' The Boolean from Read is ignored. When no row matches, the first column access below
            ' throws and the pass ends in the Catch.
            dr.Read()
            ' minutes_run is the one field not copied from the row. A difference only rounds the
            ' in-memory percent_run (42.6 becomes 43) and sends the in-memory minutes_run and
            ' percent_run.
            If client.minutes_run <> dr("minutes_run") Then
                client.percent_run = Math.Round(client.percent_run)
                sendstring = True
                sb.AppendFormat(",""minutes_run"":""{0}""", client.minutes_run)
                sb.AppendFormat(",""percent_run"":""{0}""", client.percent_run)
            End If
            ' From here on, each differing column overwrites the in-memory value and is appended.
            ' For these fields the database value wins over anything stored by handleCMD.
            If client.isrunning <> dr("isrunning") Then
                client.isrunning = CType(dr("isrunning"), Integer)
                sendstring = True
                sb.AppendFormat(",""isrunning"":""{0}""", client.isrunning)
            End If
            If client.status <> dr("status") Then
                client.status = CType(dr("status"), String)
                sendstring = True
                sb.AppendFormat(",""status"":""{0}""", System.Web.HttpUtility.JavaScriptStringEncode(client.status))
            End If

            If client.washmediaid <> dr("washmediaid") Then
                client.washmediaid = CType(dr("washmediaid"), Integer)
                sendstring = True
                sb.AppendFormat(",""washmediaid"":""{0}""", client.washmediaid)
            End If
            If client.pulsetime <> dr("pulsetime") Then
                client.pulsetime = CType(dr("pulsetime"), Integer)
                sendstring = True
                sb.AppendFormat(",""pulsetime"":""{0}""", client.pulsetime)
            End If
            If client.settime <> dr("settime") Then
                client.settime = CType(dr("settime"), Integer)
                sendstring = True
                sb.AppendFormat(",""settime"":""{0}""", client.settime)
            End If
            If client.pitch <> dr("pitch") Then
                client.pitch = CType(dr("pitch"), Integer)
                sendstring = True
                sb.AppendFormat(",""pitch"":""{0}""", client.pitch)
            End If
            If client.speed <> dr("speed") Then
                client.speed = CType(dr("speed"), String)
                sendstring = True
                sb.AppendFormat(",""speed"":""{0}""", client.speed)
            End If
            If client.caseid <> dr("caseid") Then
                client.caseid = CType(dr("caseid"), Integer)
                sendstring = True
                sb.AppendFormat(",""caseid"":""{0}""", client.caseid)
            End If
            If client.temp_media <> dr("temp_media") Then
                client.temp_media = CType(dr("temp_media"), Integer)
                sendstring = True
                sb.AppendFormat(",""temp_media"":""{0}""", client.temp_media)
            End If
            If client.temp_initial <> dr("temp_initial") Then
                client.temp_initial = CType(dr("temp_initial"), Integer)
                sendstring = True
                sb.AppendFormat(",""temp_initial"":""{0}""", client.temp_initial)
            End If
            If client.cargo_before_id <> dr("cargo_before_id") Then
                client.cargo_before_id = CType(dr("cargo_before_id"), Integer)
                sendstring = True
                sb.AppendFormat(",""cargo_before_id"":""{0}""", client.cargo_before_id)
            End If
            If client.cargo_after_id <> dr("cargo_after_id") Then
                client.cargo_after_id = CType(dr("cargo_after_id"), Integer)
                sendstring = True
                sb.AppendFormat(",""cargo_after_id"":""{0}""", client.cargo_after_id)
            End If
            If client.isauto <> dr("isauto") Then
                client.isauto = CType(dr("isauto"), Integer)
                sendstring = True
                sb.AppendFormat(",""isauto"":""{0}""", client.isauto)
            End If
            If client.ownnotes <> dr("ownnotes") Then
                client.ownnotes = CType(dr("ownnotes"), String)
                sendstring = True
                sb.AppendFormat(",""ownnotes"":""{0}""", System.Web.HttpUtility.JavaScriptStringEncode(client.ownnotes))
            End If
            If client.time_begin <> dr("time_begin") Then
                client.time_begin = CType(dr("time_begin"), String)
                sendstring = True
                sb.AppendFormat(",""time_begin"":""{0}""", client.time_begin)
            End If
            If client.time_end <> dr("time_end") Then
                client.time_end = CType(dr("time_end"), String)
                sendstring = True
                sb.AppendFormat(",""time_end"":""{0}""", client.time_end)
            End If
            If client.tankid <> dr("tankid") Then
                client.tankid = CType(dr("tankid"), Integer)
                sendstring = True
                sb.AppendFormat(",""tankid"":""{0}""", client.tankid)
            End If
            sb.Append("}")
            dr.Close()
            ' Tested after the isrunning column has been copied in, so it reflects the database.
            ' Only a running record is written back. REPLACE INTO stores the whole in-memory
            ' record, which is how the in-memory minutes_run and percent_run reach the table.
            If client.isrunning = 1 Then
                ' The @tcmid parameter from the select is removed because the replace statement is
                ' built as text and takes no parameters.
                Command.Parameters.Clear()
                Command.CommandText = "replace into act_TCM_status (" & client.allMember & ")" & "VALUES(" & client.ToString & ")"
                Command.ExecuteScalar()
            End If

            cnn.Close()
            ' With no differing field nothing is sent, so clients only receive changes.
            If sendstring Then
                ref.sendToAllClients(sb.ToString())
                Console.WriteLine("Sendstring: " & sb.ToString)
                sendstring = False
            End If
            client.datahasChanged(False)
            ' The sleep runs while the Mutex is still held, so every completed pass keeps other
            ' Mutex holders waiting for at least 200 ms.
            Thread.Sleep(200)
            stopwatch.Stop()
            ' Elapsed.Milliseconds is only the millisecond component of the TimeSpan, so a 1250 ms
            ' pass prints 250.
            Console.WriteLine("loop sequence " & stopwatch.Elapsed.Milliseconds.ToString)
        Catch ex As Exception
            Debug.Print(ex.ToString)
            Console.WriteLine("Exception in ClientThread. Message: " & ex.ToString)
            ' The exception is swallowed here, so control always reaches ReleaseMutex below, on
            ' the same thread that took the Mutex.
            cnn.Close()
        End Try
        Console.WriteLine("THREAD CLOSED")
        mut.ReleaseMutex()
    End Sub
End Class

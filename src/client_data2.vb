' Holds one record of a timed run, with one property per column, and raises dataChanged carrying
' tcmid when a tracked property changes. Most setters compare the new value with the field and
' call datahasChanged. That method raises the event only on a False-to-True transition, so callers
' must pass False to arm the next notification. Setting isrunning to 1 or 0 starts or stops a
' one-minute timer whose ticks advance minutes_run and percent_run. allMember and ToString build a
' matching column list and quoted value list, and the two copy methods snapshot the record.
Imports System.Timers

Public Class client_data2
    Private m_dataHasChanged As Boolean
    Private m_rowid As Integer
    Private m_tankid As Integer
    Private m_washmediaid As Integer
    Private m_pulsetime As Integer
    Private m_settime As Integer
    Private m_minutes_run As Integer
    Private m_speed As String
    Private m_tcmid As String
    Private m_pitch As Integer
    Private m_caseid As Integer
    Private m_percent_run As Single
    Private m_temp_media As Integer
    Private m_temp_initial As Integer
    Private m_cargo_before_id As Integer
    Private m_cargo_after_id As Integer
    Private m_isrunning As Integer
    Private m_isauto As Integer
    Private m_ownnotes As String
    Private m_time_begin As String
    Private m_time_end As String
    Private m_status As String

    Private m_SessionID As String
    Private m_Jtype As String


    '   private timer used to count and update minute on routine.

    Private timerMinutes As New System.Timers.Timer(60000)

    Public Sub New()
        ' The handler is bound to this instance and the timer starts disabled, so only the
        ' isrunning setter turns it on. Visual Basic's relaxed delegate conversion lets the
        ' parameterless countMinutes handle Elapsed, which runs on a thread-pool thread.
        AddHandler timerMinutes.Elapsed, AddressOf countMinutes
        timerMinutes.Enabled = False
    End Sub
    ' this clones the object to store old data.
    Public Function ShallowCopy() As client_data2
        ' MemberwiseClone copies the timerMinutes reference and the event's handler list. The
        ' clone therefore shares the original's timer, whose ticks still update the original, and
        ' setting isrunning on either object starts or stops that one timer.
        Return DirectCast(MemberwiseClone(), client_data2)
    End Function
    Public Function CopyWithProperty() As client_data2
        ' Copies go through the setters, so the new object keeps its own timer, and copying
        ' isrunning = 1 starts it. A fresh copy has no dataChanged subscribers, so the raises
        ' inside those setters reach no handler. Its change flag is left True whenever a copied
        ' tracked value differs from the default.
        Dim thisCopy As New client_data2

        thisCopy.tankid = tankid
        thisCopy.rowid = rowid
        thisCopy.tankid = tankid
        thisCopy.washmediaid = washmediaid
        thisCopy.pulsetime = pulsetime
        thisCopy.settime = settime
        thisCopy.minutes_run = minutes_run
        thisCopy.speed = speed
        thisCopy.tcmid = tcmid
        thisCopy.pitch = pitch
        thisCopy.caseid = caseid
        thisCopy.percent_run = percent_run
        thisCopy.temp_media = temp_media
        thisCopy.temp_initial = temp_initial
        thisCopy.cargo_before_id = cargo_before_id
        thisCopy.cargo_after_id = cargo_after_id
        thisCopy.isrunning = isrunning
        thisCopy.isauto = isauto
        thisCopy.ownnotes = ownnotes
        thisCopy.time_begin = time_begin
        thisCopy.time_end = time_end
        thisCopy.status = status
        thisCopy.SessionID = SessionID

        Console.WriteLine("From COPY tcmid:" & thisCopy.tcmid)
        Console.WriteLine("From COPY isrunning:" & thisCopy.isrunning.ToString)
        Console.WriteLine("From COPY status:" & thisCopy.status)
        Return thisCopy
    End Function

    Public Overrides Function ToString() As String
        ' Every call stamps today's short date through the setter, so calling ToString can raise
        ' dataChanged when the stored date differs.
        time_begin = System.DateTime.Now.ToShortDateString()
        Dim strOut As String

        ' Values are wrapped in single quotes and joined by commas in the same order as allMember,
        ' leaving out rowid, SessionID and Jtype. For tankid 3 and washmediaid 7 the string begins
        ' '3','7', and it ends with the quoted status.
        strOut = "'" & m_tankid.ToString
        strOut = strOut & "','" & m_washmediaid.ToString
        strOut = strOut & "','" & m_pulsetime.ToString
        strOut = strOut & "','" & m_settime.ToString
        strOut = strOut & "','" & m_minutes_run.ToString
        strOut = strOut & "','" & m_speed
        strOut = strOut & "','" & m_tcmid
        strOut = strOut & "','" & m_pitch.ToString
        strOut = strOut & "','" & m_caseid.ToString
        strOut = strOut & "','" & m_percent_run.ToString
        strOut = strOut & "','" & m_temp_media.ToString
        strOut = strOut & "','" & m_temp_initial.ToString
        strOut = strOut & "','" & m_cargo_before_id.ToString
        strOut = strOut & "','" & m_cargo_after_id.ToString
        strOut = strOut & "','" & m_isrunning.ToString
        strOut = strOut & "','" & m_isauto.ToString
        strOut = strOut & "','" & m_ownnotes
        strOut = strOut & "','" & m_time_begin
        strOut = strOut & "','" & m_time_end
        strOut = strOut & "','" & m_status & "'"
        Return strOut
    End Function
    Public Function allMember() As String
        Dim strOut As String
        ' These are the same twenty names, in the same order as ToString's values, so the two pair
        ' up as a column list and a value list.
        strOut = "tankid"
        strOut = strOut & ", washmediaid"
        strOut = strOut & ", pulsetime"
        strOut = strOut & ", settime"
        strOut = strOut & ", minutes_run"
        strOut = strOut & ", speed"
        strOut = strOut & ", tcmid"
        strOut = strOut & ", pitch"
        strOut = strOut & ", caseid"
        strOut = strOut & ", percent_run"
        strOut = strOut & ", temp_media"
        strOut = strOut & ", temp_initial"
        strOut = strOut & ", cargo_before_id"
        strOut = strOut & ", cargo_after_id"
        strOut = strOut & ", isrunning"
        strOut = strOut & ", isauto"
        strOut = strOut & ", ownnotes"
        strOut = strOut & ", time_begin"
        strOut = strOut & ", time_end"
        strOut = strOut & ", status"

        Return strOut
    End Function

    ' this function will increase routine minutes and percentage by calulated basis for ease of monitroing 

    Private Sub countMinutes()

        ' The increment goes through the minutes_run setter, so it raises dataChanged when the
        ' flag is armed. The percentage below is then computed from the new count.
        minutes_run += 1
        ' The / operator divides as Double, so settime 45 with minutes_run 9 gives 20.0. Nothing
        ' stops the timer at settime, so the value can pass 100, and with settime 0 it becomes
        ' Infinity.
        percent_run = CSng(Math.Round(100 * (minutes_run / settime), 1))
    End Sub

    Public Sub datahasChanged(ByVal isChanged As Boolean)


        ' The event fires only on the False-to-True transition. While the flag stays True, further
        ' changes stay silent until a caller passes False. The payload is whatever tcmid holds at
        ' that moment.
        If m_dataHasChanged <> isChanged And isChanged = True Then
            RaiseEvent dataChanged(m_tcmid)
        End If
        m_dataHasChanged = isChanged
    End Sub
    Public Property Jtype() As String
        Get
            Return m_Jtype
        End Get
        Set(ByVal value As String)
            m_Jtype = value

        End Set
    End Property

    Public Property SessionID() As String
        Get
            Return m_SessionID
        End Get
        Set(ByVal value As String)
            m_SessionID = value
        End Set
    End Property


    Public Property status() As String
        Get
            Return m_status
        End Get
        Set(ByVal value As String)
            If value <> m_status Then
                ' This setter raises before storing, so a handler reading the property still sees
                ' the old value. Visual Basic string comparison treats Nothing as equal to "", so
                ' swapping one for the other does not count as a change.
                datahasChanged(True)
            End If
            m_status = value


        End Set
    End Property
    Public Property time_begin() As String
        Get
            Return m_time_begin
        End Get
        Set(ByVal value As String)
            If value <> m_time_begin Then
                datahasChanged(True)
            End If
            m_time_begin = value
        End Set
    End Property
    Public Property time_end() As String
        Get
            Return m_time_end
        End Get
        Set(ByVal value As String)
            If value <> m_time_end Then
                datahasChanged(True)
            End If
            m_time_end = value
        End Set
    End Property
    Public Property ownnotes() As String
        Get
            Return m_ownnotes
        End Get
        Set(ByVal value As String)
            If value <> m_ownnotes Then
                datahasChanged(True)
            End If
            m_ownnotes = value

        End Set
    End Property

    Public Property isauto() As Integer
        Get
            Return m_isauto
        End Get
        Set(ByVal value As Integer)
            If value <> m_isauto Then
                datahasChanged(True)
            End If
            m_isauto = value
        End Set
    End Property

    Public Property isrunning() As Integer
        Get
            Return m_isrunning
        End Get
        Set(ByVal value As Integer)
            If value <> m_isrunning Then
                datahasChanged(True)

            End If
            m_isrunning = value

            ' Interval is set back to 60000 (one minute) on each start. Values other than 0 and 1
            ' leave the timer as it is.
            If m_isrunning = 1 Then
                ' minutes_run is not reset here, so stopping and restarting carries on counting
                ' from the previous total.
                If timerMinutes.Enabled = False Then
                    timerMinutes.Interval = 60000
                    timerMinutes.Enabled = True

                End If

            End If
            If m_isrunning = 0 Then
                If timerMinutes.Enabled = True Then
                    timerMinutes.Enabled = False
                End If
            End If
        End Set

    End Property
    Public Property cargo_after_id() As Integer
        Get
            Return m_cargo_after_id
        End Get
        Set(ByVal value As Integer)
            If value <> m_cargo_after_id Then
                datahasChanged(True)
            End If
            m_cargo_after_id = value
        End Set
    End Property
    Public Property cargo_before_id() As Integer
        Get
            Return m_cargo_before_id
        End Get
        Set(ByVal value As Integer)
            If value <> m_cargo_before_id Then
                datahasChanged(True)
            End If
            m_cargo_before_id = value
        End Set
    End Property

    Public Property temp_initial() As Integer
        Get
            Return m_temp_initial
        End Get
        Set(ByVal value As Integer)
            If value <> m_temp_initial Then
                datahasChanged(True)
            End If
            m_temp_initial = value
        End Set
    End Property
    Public Property temp_media() As Integer
        Get
            Return m_temp_media
        End Get
        Set(ByVal value As Integer)
            If value <> m_temp_media Then
                datahasChanged(True)
            End If
            m_temp_media = value
        End Set
    End Property
    Public Property percent_run() As Single
        Get
            Return m_percent_run
        End Get
        Set(ByVal value As Single)

            ' percent_run, tcmid, tankid, rowid, SessionID and Jtype store their values without
            ' calling datahasChanged, so each timer tick signals only through minutes_run.
            m_percent_run = value

        End Set
    End Property
    Public Property caseid() As Integer
        Get
            Return m_caseid
        End Get
        Set(ByVal value As Integer)
            If value <> m_caseid Then
                datahasChanged(True)
            End If
            m_caseid = value
        End Set
    End Property
    Public Property pitch() As Integer
        Get
            Return m_pitch
        End Get
        Set(ByVal value As Integer)
            If value <> m_pitch Then
                datahasChanged(True)
            End If
            m_pitch = value
        End Set
    End Property
    Public Property tcmid() As String
        Get
            Return m_tcmid
        End Get
        Set(ByVal value As String)

            ' tcmid is the event payload. Changing it raises nothing, and later events carry the
            ' new value.
            m_tcmid = value

        End Set
    End Property
    Public Property speed() As String
        Get
            Return m_speed
        End Get
        Set(ByVal value As String)

            If value <> m_speed Then
                datahasChanged(True)
            End If
            m_speed = value
        End Set
    End Property
    Public Property minutes_run() As Integer
        Get
            Return m_minutes_run
        End Get
        Set(ByVal value As Integer)
            If value <> m_minutes_run Then
                datahasChanged(True)
            End If

            m_minutes_run = value

        End Set
    End Property
    Public Property settime() As Integer
        Get
            Return m_settime
        End Get
        Set(ByVal value As Integer)
            If value <> m_settime Then
                datahasChanged(True)
            End If

            m_settime = value
        End Set
    End Property
    Public Property pulsetime() As Integer
        Get
            Return m_pulsetime
        End Get
        Set(ByVal value As Integer)
            If value <> m_pulsetime Then
                datahasChanged(True)
            End If

            m_pulsetime = value
        End Set
    End Property
    Public Property washmediaid() As Integer
        Get
            Return m_washmediaid
        End Get
        Set(ByVal value As Integer)

            If value <> m_washmediaid Then
                ' Unlike the other tracked setters, this one stores the field before raising, so
                ' handlers see the new value.
                m_washmediaid = value
                datahasChanged(True)
            End If

            m_washmediaid = value


        End Set
    End Property
    Public Property tankid() As Integer
        Get
            Return m_tankid
        End Get
        Set(ByVal value As Integer)
            m_tankid = value
        End Set
    End Property
    Public Property rowid() As Integer
        Get
            Return m_rowid
        End Get
        Set(ByVal value As Integer)
            m_rowid = value
        End Set
    End Property

    ''' <summary>
    ''' Handlers receive the tcmid held when the event fires. Raising it with no subscribers does
    ''' nothing.
    ''' </summary>
    Public Event dataChanged(tcmid As String)

End Class

Imports System.Threading

' Tank cleaning machines, the washmaster database and the Washmaster PLC.
<Collection("Program")>
Public Class TcmTests
    ''' <summary>
    ''' The fixture shared by this collection's tests.
    ''' </summary>
    Private ReadOnly program As SharedProgram
    ''' <summary>
    ''' getPlcData returns 8 values mapped to the Washmaster registers from here on. These tests use
    ''' FirstRegister + 1 as TCM 1's average rpm and FirstRegister + 2 as TCM 2's rpm.
    ''' </summary>
    Private Const FirstRegister = 12341

    Public Sub New(program As SharedProgram)
        Me.program = program
    End Sub

    ''' <summary>
    ''' Builds a setTcmData message with fixed speed 2, cargoAfter 5, cargoBefore 6, washMedia 1 and
    ''' an angle span of 140 − 20 = 120.
    ''' </summary>
    Private Shared Function TcmData(tcmId As Integer, pitch As Integer, timeSet As Integer, isSet As Integer) As String
        Return "{""setTcmData"":{""tcmId"":" & tcmId & ",""pitch"":" & pitch & ",""speed"":2,""timeSet"":" & timeSet &
               ",""cargoAfter"":5,""cargoBefore"":6,""washMedia"":1,""angleMax"":140,""angleMin"":20,""isSet"":" & isSet & "}}"
    End Function

    <Fact>
    Public Sub SetTcmDataIsAnsweredByGetTcmDataWithTheDefaultPitchForZero()
        Using c As New Client(program.WsPort)
            ' Pitch 0 is sent; the reply shows 3 in its place.
            c.Send(TcmData(3, 0, 45, 1))
            Dim tcm = c.Ask("{""getTcmData"":{""tcmId"":3}}", "setTcmData")
            Assert.Equal(3, CInt(tcm("pitch")))
            Assert.Equal(45, CInt(tcm("timeSet")))
            Assert.Equal(5, CInt(tcm("cargoAfter")))
            Assert.Equal(140, CInt(tcm("angleMax")))
            Assert.Equal(1, CInt(tcm("isSet")))
            ' A record that does not deserialize is answered with an error.
            c.Send("{""setTcmData"":{""tcmId"":3,""pitch"":""x""}}")
            ' The reply for the malformed record arrives under the name "error".
            Assert.NotNull(c.Reply("error"))
        End Using
    End Sub

    <Fact>
    Public Sub RpmAboveZeroMarksTheTcmRunningAndZeroStopsIt()
        ' An rpm of 30 for TCM 2, which the program picks up on a later poll, hence the waits that
        ' follow.
        Plc.Write(program.WashmasterPort, FirstRegister + 2, 30)
        Assert.True(Eventually.Within(10, Function() program.Sql("select isRunning from actTcmStatus where tcmId=2") = "1"))
        ' A start time is stored once the TCM is running.
        Assert.NotEqual("", program.Sql("select timeBegin from actTcmStatus where tcmId=2"))
        Using c As New Client(program.WsPort)
            ' For this running TCM, live progress reads −1.
            Assert.Equal(-1, CInt(c.Ask("{""getTcmLiveData"":{""tcmId"":2}}", "setTcmLiveData")("progress")))
        End Using
        ' Resetting to 0 also restores the shared PLC state for other tests.
        Plc.Write(program.WashmasterPort, FirstRegister + 2, 0)
        Assert.True(Eventually.Within(10, Function() program.Sql("select isRunning from actTcmStatus where tcmId=2") = "0"))
    End Sub

    <Fact>
    Public Sub OfflineModeReplacesThatTcmsRegistersUntilItIsSwitchedOff()
        Using c As New Client(program.WsPort)
            ' Offline mode for TCM 4, supplying rpm 12 and average rpm 11 in place of the PLC's
            ' values.
            c.Send("{""setRunningMode"":{""tcmId"":4,""offlineTCM"":1,""offlineRpm"":12,""offlineRpmAvg"":11}}")
            Assert.True(Eventually.Within(15, Function() program.Sql("select offlineTCM from actTcmStatus where tcmId=4") = "1"))
            Dim values = c.Ask("{""getPlcData"":0}", "setPlcData").Select(Function(v) CInt(v))
            Assert.Equal(8, values.Count)
            ' The last two of the eight values are the offline ones, while the first six still
            ' mirror the PLC registers.
            Assert.Equal({12, 11}, values.Skip(6))
            Assert.Equal(Plc.Read(program.WashmasterPort, FirstRegister, 6), values.Take(6))

            ' The next getPlcData is asked without waiting, so the switch-off must be handled
            ' before that request is answered.
            c.Send("{""setRunningMode"":{""tcmId"":4,""offlineTCM"":0,""offlineRpm"":12,""offlineRpmAvg"":11}}")
            Dim own = Plc.Read(program.WashmasterPort, FirstRegister + 6, 2)
            Assert.Equal(own, c.Ask("{""getPlcData"":0}", "setPlcData").Skip(6).Select(Function(v) CInt(v)))
        End Using
    End Sub

    <Fact>
    Public Sub SubscriptionPushesCleaningTimeUntilSwitchedOff()
        Using c As New Client(program.WsPort)
            ' TCM 1 gets pitch 3 and an average rpm of 25 (FirstRegister + 1).
            c.Send(TcmData(1, 3, 60, 1))
            Plc.Write(program.WashmasterPort, FirstRegister + 1, 25)
            c.Send("{""setTcmSubscriptionOn"":0}")
            ' With the span of 120 and pitch 3: 120 / 3 = 40, 40 / 25 = 1.6, times 1000 gives
            ' 1600.
            Dim tcm1 = JToken.Parse(c.Reply("setTcmSubscriptionData", 10)).Children.First(Function(t) CInt(t("tcmId")) = 1)
            ' ((angleMax - angleMin) / pitch) / average rpm * 1000
            Assert.Equal(1600, CInt(tcm1("cleaningTime")))
            Assert.Equal(0, CInt(tcm1("progress")))
            c.Send("{""setTcmSubscriptionOff"":0}")
            ' The reply to this request shows that the off message ahead of it was handled. Pushes
            ' already queued are then drained, so any push after that fails the final check.
            c.Ask("{""getTcmLiveData"":{""tcmId"":1}}", "setTcmLiveData")
            Thread.Sleep(500)
            While c.Messages.TryTake(Nothing)
            End While
            Assert.Null(c.Reply("setTcmSubscriptionData", 5))
        End Using
    End Sub

    <Fact>
    Public Sub ReportShowsCleaningTimeFromTheAverageRpmAndProgress()
        Using c As New Client(program.WsPort)
            ' Pitch 4 and average rpm 20 give 120 / 4 = 30 and 30 / 20 = 1.5, hence cleaningTime
            ' 1500.
            c.Send(TcmData(1, 4, 60, 1))
            Plc.Write(program.WashmasterPort, FirstRegister + 1, 20)
            Dim report = c.Ask("{""getReportData"":0}", "setReportData")
            ' Four entries; entry 0 carries TCM 1's settings and readings.
            Assert.Equal(4, report.Count)
            Assert.Equal(20, CInt(report(0)("rpmAvg")))
            Assert.Equal(1500, CInt(report(0)("cleaningTime")))
            Assert.Equal(0, CInt(report(0)("progress")))
            Assert.Equal(6, CInt(report(0)("cargoBefore")))
            ' With an average rpm of 0 no time is computed, and cleaningTime reads −1.
            Plc.Write(program.WashmasterPort, FirstRegister + 1, 0)
            report = c.Ask("{""getReportData"":0}", "setReportData")
            Assert.Equal(-1, CInt(report(0)("cleaningTime")))
        End Using
    End Sub

    <Fact>
    Public Sub IniTcmDataClearsRunAndSetState()
        ' Sets run and set state straight in the database, without going through the program.
        program.Sql("update actTcmStatus set isSet=1, isRunning=1, timeBegin='2026-01-01 10:00:00' where tcmId=4")
        Using c As New Client(program.WsPort)
            c.Send("{""iniTcmData"":0}")
            ' Sql joins the columns with "|", so "0|0|" means isSet 0, isRunning 0 and an empty
            ' timeBegin.
            Assert.True(Eventually.Within(15, Function() program.Sql("select isSet, isRunning, timeBegin from actTcmStatus where tcmId=4") = "0|0|"))
        End Using
    End Sub

    <Fact>
    Public Sub SetTcmMacStoresEachMac()
        Using c As New Client(program.WsPort)
            c.Send("{""setTcmMac"":[{""tcmId"":3,""moteMac"":""AA-01""},{""tcmId"":4,""moteMac"":""AA-02""}]}")
            ' Sql joins rows with a line feed; ordering by tcmId fixes the order of the two MACs.
            Assert.True(Eventually.Within(15, Function() program.Sql("select moteMAC from actTcmStatus where tcmId in (3, 4) order by tcmId") = "AA-01" & vbLf & "AA-02"))
        End Using
    End Sub
End Class

''' <summary>
''' Uses a program of its own, because stopping its PLC would affect the shared one.
''' </summary>
Public Class LostPlcLinkTests
    <Fact>
    Public Sub ALostWashmasterPlcLinkIsReportedAndTheProgramGoesOn()
        Using program As New RunningProgram()
            program.StopWashmasterPlc()
            ' The lost link is reported on the output within 10 seconds.
            Assert.True(Eventually.Within(10, Function() program.Output.Contains("Modbus connection was lost")))
            Using c As New Client(program.WsPort)
                ' The program still answers requests served from the database after the PLC is
                ' gone.
                Assert.Equal(1, CInt(c.Ask("{""getTcmData"":{""tcmId"":1}}", "setTcmData")("tcmId")))
            End Using
        End Using
    End Sub
End Class

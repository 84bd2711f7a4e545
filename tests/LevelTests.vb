Imports System.IO

' The tank gauging system. In the stand-in ship tank 1 is measured by radar, tank 2 by
' pressure (its density device reads radars 1 and 2), draft 1 by pressure and draft 2 by radar.
<Collection("Program")>
Public Class LevelTests
    ''' <summary>
    ''' This is the one program of the Program collection, shared by every test here, so what a test
    ''' sets (sea-water density, accepted alarms, parameters of tank 3) stays for the tests that
    ''' follow it.
    ''' </summary>
    Private ReadOnly program As SharedProgram

    Public Sub New(program As SharedProgram)
        Me.program = program
    End Sub

    ''' <summary>
    ''' Sends {"get&lt;request&gt;":{"tankId":n}} and parses the value of the next message named
    ''' set&lt;request&gt;. For example, TankSettingsData with tankId 2 sends
    ''' {"getTankSettingsData":{"tankId":2}} and waits for {"setTankSettingsData":...}.
    ''' </summary>
    Private Shared Function Tank(c As Client, request As String, tankId As Integer) As JToken
        Return c.Ask("{""get" & request & """:{""tankId"":" & tankId & "}}", "set" & request)
    End Function

    ''' <summary>The gets answer from what the gauging poll read last, up to a second ago.</summary>
    Private Shared Sub AssertSoon(expected As IEnumerable(Of Single), read As Func(Of JToken), ParamArray keys As String())
        ' Keeps the values of the last read, so a timeout fails in Assert.Equal showing what was
        ' seen rather than a bare False; the result of Within is not checked itself. Keys pair
        ' with expected by position.
        Dim actual As List(Of Single) = Nothing
        Eventually.Within(15, Function()
                                 Dim answer = read()
                                 ' Each value goes through Single before comparing, so 0.955
                                 ' answered as a double equals the expected 0.955F, and 90 equals
                                 ' 90.
                                 actual = keys.Select(Function(k) CSng(answer(k))).ToList
                                 Return actual.SequenceEqual(expected)
                             End Function)
        Assert.Equal(expected, actual)
    End Sub

    ''' <summary>
    ''' Same as Tank, but keyed by draftId and always asking getDraftSettingsData.
    ''' </summary>
    Private Shared Function Draft(c As Client, draftId As Integer) As JToken
        Return c.Ask("{""getDraftSettingsData"":{""draftId"":" & draftId & "}}", "setDraftSettingsData")
    End Function

    <Fact>
    Public Sub TankDataAndCodes()
        Using c As New Client(program.WsPort)
            ' The request carries a dummy argument 0. The reply is an array whose order the test
            ' fixes: COT1, COT2, then SLOP.
            Dim tanks = c.Ask("{""getKslTankData"":0}", "setKslTankData")
            Assert.Equal({"COT1", "COT2", "SLOP"}, tanks.Select(Function(t) t("TankCode").ToString))
            Assert.Equal(4100.5F, CSng(tanks(0)("Volume")))
            c.Send("{""getKslTankCodes"":0}")
            ' No set reply is awaited here. The test expects the request text to come back as the
            ' value of an echo message, {"echo":{"getKslTankCodes":0}}, from which Reply cuts the
            ' inner text.
            Assert.Equal("{""getKslTankCodes"":0}", c.Reply("echo"))
        End Using
    End Sub

    <Fact>
    Public Sub ShipDataTakesTheOrderNumberFromTheConfigurationFileName()
        Using c As New Client(program.WsPort)
            Dim ship = c.Ask("{""getShipData"":0}", "setShipData")
            Assert.Equal("1234", ship("orderNrKsa").ToString)
            Assert.Equal("STAND-IN_TANKER", ship("name").ToString)
            Assert.Equal(3, CInt(ship("nOfTanks")))
            Assert.Equal(2, CInt(ship("nOfDrafts")))
        End Using
    End Sub

    <Fact>
    Public Sub TankSettingsJoinTheDatabaseAndTheGaugingSystem()
        Using c As New Client(program.WsPort)
            Dim settings = Tank(c, "TankSettingsData", 2)
            Assert.Equal("COT2", settings("tankCode").ToString)
            ' Tank code and liquid type are checked together with density measuring and max level.
            ' The test name has them coming from the database and the gauging system in one reply.
            Assert.Equal(2, CInt(settings("liquidType")))
            Assert.Equal(1, CInt(settings("densityMeasuring")))
            Assert.Equal(20.5F, CSng(settings("maxLevel")))
            ' Tank 1 is radar-measured, so unlike tank 2 it is expected to report no density
            ' measuring.
            Assert.Equal(0, CInt(Tank(c, "TankSettingsData", 1)("densityMeasuring")))
        End Using
    End Sub

    <Fact>
    Public Sub DraftSettings()
        Using c As New Client(program.WsPort)
            Dim settings = Draft(c, 1)
            Assert.Equal("DAFT", settings("draftCode").ToString)
            Assert.Equal(22.0F, CSng(settings("maxLevel")))
            Assert.Equal(0.5F, CSng(settings("draftAP_MP")))
        End Using
    End Sub

    <Fact>
    Public Sub MeasuringPoints()
        Using c As New Client(program.WsPort)
            Dim points = Tank(c, "MeasuringPointsSettingsData", 2)
            Assert.Equal("COT2_P1", points("sensorName1").ToString)
            Assert.Equal("COT2_P2", points("sensorName2").ToString)
            ' Tank 2 has two pressure sensors with a pipe distance between them, while tank 1
            ' names a single radar.
            Assert.Equal(1.5F, CSng(points("distanceBetweenPipes")))
            Assert.Equal("COT1_R1", Tank(c, "MeasuringPointsSettingsData", 1)("sensorName1").ToString)
        End Using
    End Sub

    <Fact>
    Public Sub SeaWaterDensity()
        Using c As New Client(program.WsPort)
            Assert.Equal(1.025F, CSng(c.Ask("{""getSeaWaterDensity"":0}", "setSeaWaterDensity")("SWDensity")))
            ' The get goes out on the same connection after the set, so its reply is expected to
            ' show 1.031 without polling. Because the program is shared, the first assertion holds
            ' only once per program.
            c.Send("{""setSeaWaterDensity"":{""SWDensity"":1.031}}")
            Assert.Equal(1.031F, CSng(c.Ask("{""getSeaWaterDensity"":0}", "setSeaWaterDensity")("SWDensity")))
        End Using
    End Sub

    <Fact>
    Public Sub TankAndDraftParametersReachTheGaugingSystem()
        Using c As New Client(program.WsPort)
            c.Send("{""setDensity"":{""tankId"":3,""density"":0.955}}")
            c.Send("{""setLevelAlarm"":{""tankId"":3,""HA"":16.8,""LA"":0.8}}")
            c.Send("{""setLevelAlarmPct"":{""tankId"":3,""HAP"":90,""LAP"":7}}")
            c.Send("{""setTankCF"":{""tankId"":3,""AP_LCF"":21.5,""CL_TCF"":1.5}}")
            ' The set and get names differ: HA comes back as highLevel, LA as lowLevel, HAP as
            ' highLevelPct, LAP as lowLevelPct. The correction factors keep their names.
            AssertSoon({0.955F, 16.8F, 0.8F, 90, 7, 21.5F, 1.5F}, Function() Tank(c, "TankSettingsData", 3),
                       "density", "highLevel", "lowLevel", "highLevelPct", "lowLevelPct", "AP_LCF", "CL_TCF")
            c.Send("{""setLevelMP"":{""tankId"":3,""AP_MP"":22,""CL_MP"":1}}")
            c.Send("{""setLevelMechOffs"":{""tankId"":3,""mechoff1"":0.3,""mechoff2"":0.4}}")
            ' The mounting points and mechanical offsets of setLevelMP and setLevelMechOffs come
            ' back in the measuring-point data, not in tank settings, with mechoff1 and mechoff2
            ' named mechOffset1 and mechOffset2.
            AssertSoon({22, 1, 0.3F, 0.4F}, Function() Tank(c, "MeasuringPointsSettingsData", 3), "AP_MP", "CL_MP", "mechOffset1", "mechOffset2")
            c.Send("{""setDraftCF"":{""draftId"":2,""AP_LCF"":181.5,""CL_TCF"":0.5}}")
            c.Send("{""setDraftMP"":{""draftId"":2,""AP_MP"":182,""CL_MP"":0.25}}")
            ' The draft correction factors come back as marksAP_LCF and marksCL_TCF, and the
            ' mounting points as draftAP_MP and draftCL_MP.
            AssertSoon({181.5F, 0.5F, 182, 0.25F}, Function() Draft(c, 2), "marksAP_LCF", "marksCL_TCF", "draftAP_MP", "draftCL_MP")
        End Using
    End Sub

    <Fact>
    Public Sub CalibrationTakesTheSensorTypeOfEachDevice()
        Using c As New Client(program.WsPort)
            ' Density calibration of tank 2 goes to the radars its density device reads.
            c.Send("{""setDensityGain"":{""tankId"":2,""gain1"":1.3,""gain2"":1.4}}")
            c.Send("{""setDensityOffset"":{""tankId"":2,""offset1"":0.05,""offset2"":0.06}}")
            c.Send("{""setDensityRawInput"":{""tankId"":2,""rawInput1"":7.5,""rawInput2"":7.6}}")
            Dim sensorKeys = {"sensorGain1", "sensorGain2", "sensorOffset1", "sensorOffset2", "rawData1", "rawData2"}
            ' The density calibration sent for tank 2 is expected back in tank 1's measuring-point
            ' data, because the radars the density device reads are the ones shown there.
            AssertSoon({1.3F, 1.4F, 0.05F, 0.06F, 7.5F, 7.6F}, Function() Tank(c, "MeasuringPointsSettingsData", 1), sensorKeys)

            c.Send("{""setLevelGain"":{""tankId"":1,""gain1"":1.1,""gain2"":1.2}}")
            c.Send("{""setLevelOffset"":{""tankId"":1,""offset1"":0.01,""offset2"":0.02}}")
            c.Send("{""setLevelRawInput"":{""tankId"":1,""rawInput1"":4.5,""rawInput2"":4.6}}")
            c.Send("{""setLevelGain"":{""tankId"":2,""gain1"":0.9,""gain2"":0.8}}")
            ' The level calibration of tank 1 overwrites those same radar values, so this check
            ' passes only once the later writes have landed. Swapping the two blocks would make
            ' the first check race the second set of writes.
            AssertSoon({1.1F, 1.2F, 0.01F, 0.02F, 4.5F, 4.6F}, Function() Tank(c, "MeasuringPointsSettingsData", 1), sensorKeys)
            ' Tank 2's level gains go to its pressure sensors and so show in tank 2's own data.
            AssertSoon({0.9F, 0.8F}, Function() Tank(c, "MeasuringPointsSettingsData", 2), "sensorGain1", "sensorGain2")

            c.Send("{""setDraftGain"":{""draftId"":1,""gain"":1.05}}")
            c.Send("{""setDraftOffset"":{""draftId"":1,""offset"":0.03}}")
            c.Send("{""setDraftRawInput"":{""draftId"":1,""rawInput"":14.2}}")
            c.Send("{""setDraftGain"":{""draftId"":2,""gain"":0.95}}")
            ' Each draft has a single gain, offset and raw input. Draft 1 is pressure-measured and
            ' draft 2 radar-measured, and both take their own gain.
            AssertSoon({1.05F, 0.03F, 14.2F}, Function() Draft(c, 1), "sensorGain", "sensorOffset", "rawData")
            AssertSoon({0.95F}, Function() Draft(c, 2), "sensorGain")
        End Using
    End Sub

    Private Shared Function Table(prefix As String, id As String, names As IEnumerable(Of String)) As String
        ' Builds a set message with the id followed by each name valued (i+1)*1.5. For example,
        ' names x1A and y1A give ,"x1A":1.5,"y1A":3, and the last of 24 names gets 36.
        Return "{""set" & prefix & """:{" & id & String.Concat(names.Select(Function(n, i) ",""" & n & """:" & (i + 1) * 1.5)) & "}}"
    End Function

    <Fact>
    Public Sub LinearizationTablesAreAnsweredAsSet()
        Dim points = Enumerable.Range(1, 6)
        ' Six points, each with an x and a y, give 12 names per sensor. For sensors A and B that
        ' is 24 names, x1A, y1A … y6A, then x1B … y6B; the single-sensor draft table has the 12
        ' names x1 … y6.
        Dim twoSensors = {"A", "B"}.SelectMany(Function(s) points.SelectMany(Function(p) {"x" & p & s, "y" & p & s})).ToList
        Dim oneSensor = points.SelectMany(Function(p) {"x" & p, "y" & p}).ToList
        Using c As New Client(program.WsPort)
            c.Send(Table("LevelLinearizationTables", """tankId"":3", twoSensors))
            c.Send(Table("DensityLinearizationTables", """tankId"":2", twoSensors))
            c.Send(Table("DraftLinearizationTable", """draftId"":2", oneSensor))
            ' The expected values repeat the (i+1)*1.5 series as Single, so y6B at index 23 must
            ' read 36.
            AssertSoon(twoSensors.Select(Function(n, i) CSng((i + 1) * 1.5)), Function() Tank(c, "LevelLinearizationTables", 3), twoSensors.ToArray)
            AssertSoon(twoSensors.Select(Function(n, i) CSng((i + 1) * 1.5)), Function() Tank(c, "DensityLinearizationTables", 2), twoSensors.ToArray)
            ' The draft table is answered under the name the program gives it.
            AssertSoon(oneSensor.Select(Function(n, i) CSng((i + 1) * 1.5)), Function() c.Ask("{""getDraftLinearizationTable"":{""draftId"":2}}", "setDraftLinearizationTable"), oneSensor.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub AcceptingATanksAlarmRemovesItFromTheList()
        Using c As New Client(program.WsPort)
            ' Accepting tank 3's alarm is permanent in the shared program, so this first check
            ' holds only before any acceptance of tank 3.
            Assert.Contains("00LE003", c.Ask("{""getAlarmList"":0}", "setAlarmList").ToString)
            c.Send("{""setAlarmAccept"":{""tankId"":3}}")
            ' The value is expected to be one JSON string of comma-separated codes. Its ToString
            ' is the bare text, so after the split Contains and DoesNotContain compare whole
            ' codes.
            Dim alarms = c.Ask("{""getAlarmList"":0}", "setAlarmList").ToString.Split(","c)
            Assert.DoesNotContain("00LE003", alarms)
            Assert.Contains("00LE001", alarms)
        End Using
    End Sub

    <Fact>
    Public Sub SaveWritesTheConfigurationAndSensorsAreAccepted()
        Using c As New Client(program.WsPort)
            c.Send("{""setDensityMechOffs"":{""tankId"":2,""mechoff1"":0.07,""mechoff2"":1.6}}")
            c.Send("{""setDraftMechOffs"":{""draftId"":1,""mechoff"":0.15}}")
            ' The mechanical offsets are sent before the save so that the written configuration
            ' carries them.
            c.Send("{""setSaveLevelConfiguration"":0}")
            c.Send("{""setAcceptLevelSensors"":0}")
            Dim file = Path.Combine(program.Folder, "conf1234.ksl")
            ' Polls for up to 15 seconds until conf1234.ksl holds both new offsets: 0.07 and 1.6
            ' for tank 2, and 0.15 for draft 1, each beside the values the file already had.
            Assert.True(Eventually.Within(15, Function() IO.File.ReadAllText(file).Contains("deref2=2 density=0.91 height=1.5 meof1=0.07 meof2=1.6") AndAlso
                                                        IO.File.ReadAllText(file).Contains("halarm=20 apmp=0.5 clmp=0 meof=0.15")))
            Assert.True(Eventually.Within(15, Function() program.Output.Contains("sensors accepted")))
        End Using
    End Sub

    <Fact>
    Public Sub DraftAndTankSubscriptionsPushTheirData()
        Using c As New Client(program.WsPort)
            c.Send("{""setDraftSubscriptionOn"":0}")
            ' Subscriptions push messages without a further request. Reply waits at most 10
            ' seconds for the first one with this name and skips any other messages.
            Dim drafts = JToken.Parse(c.Reply("setDraftSubscriptionData", 10))
            Assert.Equal({9.75F, 9.05F, 0.35F}, {"aft", "fwd", "trim"}.Select(Function(k) CSng(drafts(k))))
            c.Send("{""setDraftSubscriptionOff"":0}")
            c.Send("{""setTankSubscriptionOn"":0}")
            Dim tanks = JToken.Parse(c.Reply("setTankSubscriptionData", 10))
            ' Innage for tank 1 (type 1), ullage for the slop tank (type 5), speed per minute.
            Assert.Equal(16.25F, CSng(tanks(0)("level")))
            ' A precision of 3 accepts any speed that rounds to 0.600.
            Assert.Equal(0.6, CDbl(tanks(0)("speed")), 3)
            Assert.Equal(15.0F, CSng(tanks(2)("level")))
            c.Send("{""setTankSubscriptionOff"":0}")
        End Using
    End Sub
End Class

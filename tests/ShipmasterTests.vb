' Valves and pumps of the Shipmaster PLC. The stand-in PLC publishes its layout at
' 9899: valve setup blocks at 10000, pump setup blocks at 10100, valve commands at 10200, valve
' set positions at 10220, actual positions at 10230, pump commands at 10240, pump set points at
' 10290, the heartbeat at 10300.
<Collection("Program")>
Public Class ShipmasterTests
    ''' <summary>
    ''' The fixture shared by this collection's tests; ShipmasterPort reaches the PLC directly,
    ''' bypassing the program.
    ''' </summary>
    Private ReadOnly program As SharedProgram
    ''' <summary>
    ''' Register ids sent to the program count from 1 at this address, so registerId 2 is
    ''' StartAddress + 1.
    ''' </summary>
    Private Const StartAddress = 9899

    Public Sub New(program As SharedProgram)
        Me.program = program
    End Sub

    ''' <summary>Waits until the poller has made the handshake and filled both setup caches.</summary>
    Private Sub WaitForSetupCaches(c As Client)
        ' The handshake can be slow, hence 90 seconds. The caches are complete once they list 6
        ' valves and 2 pumps.
        Assert.True(Eventually.Within(90, Function() c.Ask("{""getSmAllValvesSetupData"":0}", "setSmAllValvesSetupData").Count = 6 AndAlso
                                                     c.Ask("{""getSmAllPumpsSetupData"":0}", "setSmAllPumpsSetupData").Count = 2))
    End Sub

    ''' <summary>
    ''' Reads one register straight from the PLC, so assertions see what the program wrote rather
    ''' than its cache.
    ''' </summary>
    Private Function Register(address As Integer) As Integer
        Return Plc.Read(program.ShipmasterPort, address, 1)(0)
    End Function

    <Fact>
    Public Sub RegistersAtTheStartAddressAreReadAndWritten()
        Using c As New Client(program.WsPort)
            WaitForSetupCaches(c)
            ' The 19 registers starting at StartAddress, as the program last read them.
            Dim registers = c.Ask("{""getSmPlcData"":0}", "setSmPlcData").Select(Function(r) CInt(r))
            Assert.Equal(19, registers.Count)
            ' The first four form the handshake block checked again in
            ' InitSmPlcRepeatsTheHandshake; the fifth is the valve setup base 10000.
            Assert.Equal({2, 4, 2, 0, 10000, 16}, registers.Take(6))
            c.Send("{""setSmPlcRegister"":{""registerId"":2,""value"":9}}")
            Assert.True(Eventually.Within(10, Function() Register(StartAddress + 1) = 9))
            ' registerId 5 (StartAddress + 4) still holds 10000, so the write changed only the one
            ' register.
            Assert.Equal(10000, Register(StartAddress + 4))
        End Using
    End Sub

    <Fact>
    Public Sub ValveSetupIsReadCachedAndWritten()
        Using c As New Client(program.WsPort)
            WaitForSetupCaches(c)
            ' Answered from the setup cache.
            Assert.Equal(121, CInt(c.Ask("{""getSmValveSetupData"":{""id"":3}}", "setSmValveSetupData")("lsOpenHwAddr")))
            c.Send("{""setSmValveSetupData"":{""id"":4,""type"":2,""subType"":1,""errorTimeout"":77,""settlingTimeOpen"":6,""settlingTimeClose"":6,""gain"":110,""offset"":2,""openTime"":25,""closeTime"":25,""lsOpenHwAddr"":131,""lsCloseHwAddr"":132,""getPositionHwAddr"":133,""solOpenHwAddr"":134,""solCloseHwAddr"":135,""setPositionHwAddr"":136}}")
            ' Valve blocks are 16 registers, one per field of the message in order: id, type,
            ' subType, errorTimeout and so on. Valve 4 starts at 10000 + 3 × 16 = 10048, and
            ' errorTimeout is its fourth field, at 10048 + 3 = 10051.
            Assert.True(Eventually.Within(10, Function() Register(10048 + 3) = 77))
            ' Both the single read and the full list reflect the write; entry 3 of the list is
            ' valve 4.
            Assert.Equal(77, CInt(c.Ask("{""getSmValveSetupData"":{""id"":4}}", "setSmValveSetupData")("errorTimeout")))
            Assert.Equal(77, CInt(c.Ask("{""getSmAllValvesSetupData"":0}", "setSmAllValvesSetupData")(3)("errorTimeout")))
        End Using
    End Sub

    <Fact>
    Public Sub PumpSetupIsReadCachedAndWritten()
        Using c As New Client(program.WsPort)
            WaitForSetupCaches(c)
            ' Answered from the setup cache.
            Assert.Equal(225, CInt(c.Ask("{""getSmPumpSetupData"":{""id"":2}}", "setSmPumpSetupData")("getRevsHwAddr")))
            c.Send("{""setSmPumpSetupData"":{""id"":2,""type"":1,""subType"":0,""errorTimeout"":60,""gainGeneral"":100,""offsetGeneral"":0,""emeStopHwAddr"":221,""setRevsHwAddr"":222,""increaseHwAddr"":223,""decreaseHwAddr"":224,""getRevsHwAddr"":225,""localRemHwAddr"":226,""startHwAddr"":227,""stopHwAddr"":228,""getPressOutlHwAddr"":229,""getPressInlHwAddr"":230,""PIDGain"":9,""PIDIntegration"":2,""PIDDerivation"":1,""startedHwAddr"":231,""stoppedHwAddr"":232}}")
            ' Pump blocks are 21 registers, one per field of the message in order. Pump 2 starts
            ' at 10100 + 21 = 10121, and PIDGain is its field at offset 16, at 10137.
            Assert.True(Eventually.Within(10, Function() Register(10121 + 16) = 9))
            ' Entry 1 of the list is pump 2.
            Assert.Equal(9, CInt(c.Ask("{""getSmAllPumpsSetupData"":0}", "setSmAllPumpsSetupData")(1)("PIDGain")))
        End Using
    End Sub

    <Fact>
    Public Sub CommandsAndSetPointsAreWrittenToThePlc()
        Using c As New Client(program.WsPort)
            WaitForSetupCaches(c)
            ' Runtime arrays hold one register per device at id − 1. Valve 2 therefore has its
            ' command at 10200 + 1 and its set position at 10220 + 1, while pump 1 has its command
            ' at 10240 and its set point at 10290.
            c.Send("{""setSmValveRuntimeData"":{""id"":2,""setPos"":50,""command"":3}}")
            c.Send("{""setSmPumpRuntimeData"":{""id"":1,""setPoint"":900,""command"":1}}")
            Assert.True(Eventually.Within(15, Function() Register(10201) = 3 AndAlso Register(10221) = 50 AndAlso Register(10240) = 1 AndAlso Register(10290) = 900))
        End Using
    End Sub

    <Fact>
    Public Sub ValveAndPumpSubscriptionsPushThePolledValues()
        Using c As New Client(program.WsPort)
            WaitForSetupCaches(c)
            ' The actual position of valve 1 (10230 + 0) is written to the PLC itself, so the
            ' value pushed later must come from the program's polling.
            Plc.Write(program.ShipmasterPort, 10230, 42)
            c.Send("{""setSmValveSubscriptionOn"":0}")
            Assert.True(Eventually.Within(15, Function() CInt(JToken.Parse(c.Reply("setSmValveSubscriptionData"))(0)("actualPos")) = 42))
            c.Send("{""setSmValveSubscriptionOff"":0}")
            c.Send("{""setSmPumpSubscriptionOn"":0}")
            ' The first push for the pump subscription, waiting up to 10 seconds.
            Dim pumps = JToken.Parse(c.Reply("setSmPumpSubscriptionData", 10))
            Assert.Equal({1, 1450, 8, 2}, {"status", "actualRevs", "actualOPres", "actualIPres"}.Select(Function(k) CInt(pumps(0)(k))))
            c.Send("{""setSmPumpSubscriptionOff"":0}")
        End Using
    End Sub

    <Fact>
    Public Sub InitSmPlcRepeatsTheHandshake()
        Using c As New Client(program.WsPort)
            WaitForSetupCaches(c)
            ' After the first handshake the block reads 2, 4, 2, 0; its fourth register is the
            ' flag.
            Assert.Equal({2, 4, 2, 0}, Plc.Read(program.ShipmasterPort, StartAddress, 4))
            c.Send("{""initSmPLC"":0}")
            ' The PLC publishes its layout again on the handshake; the program reads it and clears the flag.
            Assert.True(Eventually.Within(30, Function() Register(StartAddress + 3) = 1))
            Assert.True(Eventually.Within(30, Function() Plc.Read(program.ShipmasterPort, StartAddress, 4).SequenceEqual({2, 4, 2, 0})))
            ' The handshake refills both caches before the test ends, leaving the shared program
            ' as other tests expect.
            WaitForSetupCaches(c)
        End Using
    End Sub

    <Fact>
    Public Sub TheLastTwoValveStatusesCarryTheCommunicationFlags()
        Using c As New Client(program.WsPort)
            WaitForSetupCaches(c)
            ' Entries 4 and 5 are the last two of the six valve entries pushed in the
            ' subscription.
            c.Send("{""setSmValveSubscriptionOn"":0}")
            ' The stand-in ship's alarm list holds a radar sensor failure, 01RS.
            Assert.Equal(1, CInt(JToken.Parse(c.Reply("setSmValveSubscriptionData"))(4)("status")))
            ' The stand-in PLC moves its heartbeat register.
            Assert.True(Eventually.Within(40, Function() CInt(JToken.Parse(c.Reply("setSmValveSubscriptionData"))(5)("status")) = 0))
            ' Switching off leaves no valve subscription running in the shared program.
            c.Send("{""setSmValveSubscriptionOff"":0}")
        End Using
    End Sub
End Class

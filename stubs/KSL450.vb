' Stand-in for the tank gauging system's COM classes KSL450.clsOnline and KSL450.clsKSLData. There
' is no COM here and the gauging system, a host program with its devices, is not rebuilt: both
' classes answer from one ship held in the plain text file conf<NNNN>.ksl beside the program, and
' store what the program sets. Every call answers a nonzero Short on success and 0 on failure.
Imports System.Globalization
Imports System.IO

Namespace Global.KSL450
    ''' <summary>
    ''' The ship: a line an element, "kind key=value key=value ...". Kinds are ship, tank, level
    ''' (level devices), dens (density devices), draft, draftdev (draft devices), press and radar
    ''' (sensors). References are 1-based positions within a kind; a key left out reads as 0.
    ''' </summary>
    Friend Module Ship
        Private elements As List(Of Dictionary(Of String, String))

        Friend Function FileName() As String
            Return Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "conf*.ksl")(0)
        End Function

        Friend Function Items(kind As String) As List(Of Dictionary(Of String, String))
            SyncLock GetType(Ship)
                If elements Is Nothing Then Load()
            End SyncLock
            Return elements.Where(Function(e) e("kind") = kind).ToList
        End Function

        Private Sub Load()
            elements = New List(Of Dictionary(Of String, String))
            For Each line In File.ReadAllLines(FileName())
                Dim words = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 OrElse words(0).StartsWith("#") Then Continue For
                Dim e As New Dictionary(Of String, String) From {{"kind", words(0)}}
                For Each word In words.Skip(1)
                    e(word.Substring(0, word.IndexOf("="c))) = word.Substring(word.IndexOf("="c) + 1)
                Next
                elements.Add(e)
            Next
        End Sub

        Friend Sub Save()
            File.WriteAllLines(FileName(), elements.Select(Function(e) String.Join(" ", e.Select(Function(p) If(p.Key = "kind", p.Value, p.Key & "=" & p.Value)))))
        End Sub

        Friend Function Item(kind As String, ref As Object) As Dictionary(Of String, String)
            Return Items(kind)(CInt(ref) - 1)
        End Function

        Friend Function Value(Of T)(e As Dictionary(Of String, String), key As String) As T
            Dim text As String = Nothing
            If Not e.TryGetValue(key, text) Then text = If(GetType(T) Is GetType(String), "", "0")
            Return CType(Convert.ChangeType(text, GetType(T), CultureInfo.InvariantCulture), T)
        End Function

        ''' <summary>Fills the array with one key of every element of a kind.</summary>
        Friend Sub Fill(Of T)(ByRef values As T(), kind As String, key As String)
            values = Items(kind).Select(Function(e) Value(Of T)(e, key)).ToArray
        End Sub

        Friend Sub SetValue(e As Dictionary(Of String, String), key As String, newValue As Single)
            e(key) = newValue.ToString(CultureInfo.InvariantCulture)
        End Sub
    End Module

    Public Class clsOnline
        Public Function GetNumberOfTanks() As Short
            Return CShort(Items("tank").Count)
        End Function

        Public Function GetNumberOfDrafts() As Short
            Return CShort(Items("draft").Count)
        End Function

        Public Function SetLRSWDData(density As Single, mode As Short) As Short
            SetValue(Items("ship")(0), "swdens", density)
            Return 1
        End Function

        Public Function Execute(commands As String()) As Short
            Select Case commands(0)
                Case "Save"
                    Ship.Save()
                Case "AcceptSensors"
                    Console.WriteLine("Gauging system: sensors accepted")
                Case Else
                    Return 0
            End Select
            Return 1
        End Function

        Public Function GetDraftData(ByRef code As String(), ByRef draft As Single(), ByRef draftCorr As Single(), ByRef status As Short(),
                                     ByRef trim As Single, ByRef trimStatus As Short, ByRef heel As Single, ByRef heelStatus As Short) As Short
            Fill(code, "draft", "code")
            Fill(draft, "draft", "draft")
            Fill(draftCorr, "draft", "draftcorr")
            Fill(status, "draft", "status")
            trim = Value(Of Single)(Items("ship")(0), "trim")
            heel = Value(Of Single)(Items("ship")(0), "heel")
            Return 1
        End Function

        Public Function GetTankData3(ByRef code As String(), ByRef ullage As Single(), ByRef ullCorr As Single(), ByRef ulStat As Short(),
                                     ByRef innage As Single(), ByRef innCorr As Single(), ByRef inStat As Short(), ByRef volume As Single(),
                                     ByRef voStat As Short(), ByRef density As Single(), ByRef deStat As Short(), ByRef tempH As Single(),
                                     ByRef thStat As Short(), ByRef tempM As Single(), ByRef tmStat As Short(), ByRef tempL As Single(),
                                     ByRef tlStat As Short(), ByRef meanTemp As Single(), ByRef mtStat As Short(), ByRef pressure As Single(),
                                     ByRef prStat As Short(), ByRef flowRate As Single(), ByRef frStat As Short()) As Short
            Fill(code, "tank", "code")
            Fill(ullage, "tank", "ullage")
            Fill(ullCorr, "tank", "ullage")
            Fill(ulStat, "tank", "status")
            Fill(innage, "tank", "innage")
            Fill(innCorr, "tank", "innage")
            Fill(inStat, "tank", "status")
            Fill(volume, "tank", "volume")
            Fill(voStat, "tank", "status")
            Fill(density, "tank", "density")
            Fill(deStat, "tank", "status")
            Fill(tempH, "tank", "temp")
            Fill(thStat, "tank", "status")
            Fill(tempM, "tank", "temp")
            Fill(tmStat, "tank", "status")
            Fill(tempL, "tank", "temp")
            Fill(tlStat, "tank", "status")
            Fill(meanTemp, "tank", "temp")
            Fill(mtStat, "tank", "status")
            Fill(pressure, "tank", "pressure")
            Fill(prStat, "tank", "status")
            Fill(flowRate, "tank", "flowrate")
            Fill(frStat, "tank", "status")
            Return 1
        End Function
    End Class

    Public Class clsKSLData
        Public Function GetKSLFileName(ByRef name As String) As Short
            name = Ship.FileName()
            Return 1
        End Function

        Public Function GetShipData(ByRef name As String, ByRef hullNumber As String, ByRef length As Single, ByRef breadth As Single,
                                    ByRef swDens As Single, ByRef filterOn As Short, ByRef thCorrOn As Short, ByRef alarmHyst As Single,
                                    ByRef draftType As Short, ByRef alpha As Single, ByRef beta As Single, ByRef latitude As Short,
                                    ByRef nofTankC As Short, ByRef nofDraftC As Short, ByRef nofTrimC As Short, ByRef nofHeelC As Short,
                                    ByRef nofATMC As Short, ByRef nofLevelD As Short, ByRef nofPressD As Short, ByRef nofDensD As Short,
                                    ByRef nofTempHD As Short, ByRef nofTempMD As Short, ByRef nofTempLD As Short, ByRef nofDraftD As Short,
                                    ByRef nofTrimD As Short, ByRef nofHeelD As Short, ByRef nofATMD As Short, ByRef nofPressS As Short,
                                    ByRef nofRadarS As Short, ByRef nofTempS As Short, ByRef nofInclS As Short) As Short
            Dim s = Items("ship")(0)
            name = Value(Of String)(s, "name")
            hullNumber = Value(Of String)(s, "hull")
            length = Value(Of Single)(s, "length")
            breadth = Value(Of Single)(s, "breadth")
            swDens = Value(Of Single)(s, "swdens")
            thCorrOn = Value(Of Short)(s, "thcorr")
            nofTankC = CShort(Items("tank").Count)
            nofDraftC = CShort(Items("draft").Count)
            nofLevelD = CShort(Items("level").Count)
            nofDensD = CShort(Items("dens").Count)
            nofDraftD = CShort(Items("draftdev").Count)
            nofPressS = CShort(Items("press").Count)
            nofRadarS = CShort(Items("radar").Count)
            Return 1
        End Function

        Public Function GetTankAuxData(ByRef maxLevel As Single(), ByRef hAlarmPct As Single(), ByRef lAlarmPct As Single()) As Short
            Fill(maxLevel, "tank", "maxlevel")
            Fill(hAlarmPct, "level", "halarmpct")
            Fill(lAlarmPct, "level", "lalarmpct")
            Return 1
        End Function

        Public Function GetTankCData(ByRef code As String(), ByRef name As String(), ByRef lRef As Short(), ByRef pRef As Short(),
                                     ByRef dRef As Short(), ByRef thRef As Short(), ByRef tmRef As Short(), ByRef tlRef As Short(),
                                     ByRef crgCat As String(), ByRef deV15C As Single(), ByRef apLcf As Single(), ByRef clTcf As Single(),
                                     ByRef vtRef As Short(), ByRef vVolume As Single(), ByRef maxVolume As Single(), ByRef meanTemp As Single(),
                                     ByRef mtStatus As Short()) As Short
            Fill(code, "tank", "code")
            Fill(name, "tank", "name")
            Fill(lRef, "tank", "lref")
            Fill(pRef, "tank", "pref")
            Fill(dRef, "tank", "dref")
            Fill(thRef, "tank", "thref")
            Fill(tmRef, "tank", "tmref")
            Fill(tlRef, "tank", "tlref")
            Fill(crgCat, "tank", "cargo")
            Fill(deV15C, "tank", "density")
            Fill(apLcf, "tank", "aplcf")
            Fill(clTcf, "tank", "cltcf")
            Fill(vtRef, "tank", "vtref")
            Fill(vVolume, "tank", "volume")
            Fill(maxVolume, "tank", "maxvolume")
            Fill(meanTemp, "tank", "temp")
            Fill(mtStatus, "tank", "status")
            Return 1
        End Function

        Public Function GetLevelDData(ByRef lRef1 As Short(), ByRef lRef2 As Short(), ByRef type As Short(), ByRef kLevel As Single(),
                                      ByRef uLevel As Single(), ByRef fLevel As Single(), ByRef level As Single(), ByRef speed As Single(),
                                      ByRef time As Single(), ByRef min As Single(), ByRef max As Single(), ByRef status As Short(),
                                      ByRef alarm As Short(), ByRef hhAlarm As Single(), ByRef hAlarm As Single(), ByRef llAlarm As Single(),
                                      ByRef lAlarm As Single(), ByRef apMp As Single(), ByRef clMp As Single(), ByRef meof1 As Single(),
                                      ByRef meof2 As Single()) As Short
            Fill(lRef1, "level", "lref1")
            Fill(lRef2, "level", "lref2")
            Fill(type, "level", "type")
            Fill(kLevel, "level", "level")
            Fill(uLevel, "level", "level")
            Fill(fLevel, "level", "level")
            Fill(level, "level", "level")
            Fill(speed, "level", "speed")
            Fill(time, "level", "time")
            Fill(min, "level", "min")
            Fill(max, "level", "max")
            Fill(status, "level", "status")
            Fill(alarm, "level", "alarm")
            Fill(hhAlarm, "level", "hhalarm")
            Fill(hAlarm, "level", "halarm")
            Fill(llAlarm, "level", "llalarm")
            Fill(lAlarm, "level", "lalarm")
            Fill(apMp, "level", "apmp")
            Fill(clMp, "level", "clmp")
            Fill(meof1, "level", "meof1")
            Fill(meof2, "level", "meof2")
            Return 1
        End Function

        Public Function GetDensDData(ByRef deRef1 As Short(), ByRef deRef2 As Short(), ByRef type As Short(), ByRef dens As Single(),
                                     ByRef min As Single(), ByRef max As Single(), ByRef status As Short(), ByRef alarm As Short(),
                                     ByRef hAlarm As Single(), ByRef lAlarm As Single(), ByRef actHeight As Single(), ByRef meof1 As Single(),
                                     ByRef meof2 As Single()) As Short
            Fill(deRef1, "dens", "deref1")
            Fill(deRef2, "dens", "deref2")
            Fill(type, "dens", "type")
            Fill(dens, "dens", "density")
            Fill(min, "dens", "min")
            Fill(max, "dens", "max")
            Fill(status, "dens", "status")
            Fill(alarm, "dens", "alarm")
            Fill(hAlarm, "dens", "halarm")
            Fill(lAlarm, "dens", "lalarm")
            Fill(actHeight, "dens", "height")
            Fill(meof1, "dens", "meof1")
            Fill(meof2, "dens", "meof2")
            Return 1
        End Function

        Public Function GetDraftCData(ByRef code As String(), ByRef name As String(), ByRef ddrRef As Short(), ByRef apLcf As Single(),
                                      ByRef clTcf As Single()) As Short
            Fill(code, "draft", "code")
            Fill(name, "draft", "name")
            Fill(ddrRef, "draft", "ddrref")
            Fill(apLcf, "draft", "aplcf")
            Fill(clTcf, "draft", "cltcf")
            Return 1
        End Function

        Public Function GetDraftDData(ByRef drRef As Short(), ByRef type As Short(), ByRef kDraft As Single(), ByRef uDraft As Single(),
                                      ByRef fDraft As Single(), ByRef draft As Single(), ByRef speed As Single(), ByRef time As Single(),
                                      ByRef min As Single(), ByRef max As Single(), ByRef status As Short(), ByRef alarm As Short(),
                                      ByRef hhAlarm As Single(), ByRef hAlarm As Single(), ByRef llAlarm As Single(), ByRef lAlarm As Single(),
                                      ByRef apMp As Single(), ByRef clMp As Single(), ByRef meof As Single()) As Short
            Fill(drRef, "draftdev", "drref")
            Fill(type, "draftdev", "type")
            Fill(kDraft, "draftdev", "draft")
            Fill(uDraft, "draftdev", "draft")
            Fill(fDraft, "draftdev", "draft")
            Fill(draft, "draftdev", "draft")
            Fill(speed, "draftdev", "speed")
            Fill(time, "draftdev", "time")
            Fill(min, "draftdev", "min")
            Fill(max, "draftdev", "max")
            Fill(status, "draftdev", "status")
            Fill(alarm, "draftdev", "alarm")
            Fill(hhAlarm, "draftdev", "hhalarm")
            Fill(hAlarm, "draftdev", "halarm")
            Fill(llAlarm, "draftdev", "llalarm")
            Fill(lAlarm, "draftdev", "lalarm")
            Fill(apMp, "draftdev", "apmp")
            Fill(clMp, "draftdev", "clmp")
            Fill(meof, "draftdev", "meof")
            Return 1
        End Function

        Public Function GetPressSData(ByRef name As String(), ByRef input As Single(), ByRef press As Single(),
                                      ByRef inn1 As Single(), ByRef out1 As Single(), ByRef inn2 As Single(), ByRef out2 As Single(),
                                      ByRef inn3 As Single(), ByRef out3 As Single(), ByRef inn4 As Single(), ByRef out4 As Single(),
                                      ByRef inn5 As Single(), ByRef out5 As Single(), ByRef inn6 As Single(), ByRef out6 As Single(),
                                      ByRef gain As Single(), ByRef offset As Single(), ByRef vented As Short(), ByRef dauType As Short(),
                                      ByRef dau As String(), ByRef channel As Short(), ByRef status As Short()) As Short
            FillSensors("press", name, input, press, inn1, out1, inn2, out2, inn3, out3, inn4, out4, inn5, out5, inn6, out6, gain, offset, dauType, dau, channel, status)
            Fill(vented, "press", "vented")
            Return 1
        End Function

        Public Function GetRadarSData(ByRef name As String(), ByRef input As Single(), ByRef level As Single(),
                                      ByRef inn1 As Single(), ByRef out1 As Single(), ByRef inn2 As Single(), ByRef out2 As Single(),
                                      ByRef inn3 As Single(), ByRef out3 As Single(), ByRef inn4 As Single(), ByRef out4 As Single(),
                                      ByRef inn5 As Single(), ByRef out5 As Single(), ByRef inn6 As Single(), ByRef out6 As Single(),
                                      ByRef gain As Single(), ByRef offset As Single(), ByRef dauType As Short(),
                                      ByRef dau As String(), ByRef channel As Short(), ByRef status As Short()) As Short
            FillSensors("radar", name, input, level, inn1, out1, inn2, out2, inn3, out3, inn4, out4, inn5, out5, inn6, out6, gain, offset, dauType, dau, channel, status)
            Return 1
        End Function

        Private Sub FillSensors(kind As String, ByRef name As String(), ByRef input As Single(), ByRef output As Single(),
                                ByRef inn1 As Single(), ByRef out1 As Single(), ByRef inn2 As Single(), ByRef out2 As Single(),
                                ByRef inn3 As Single(), ByRef out3 As Single(), ByRef inn4 As Single(), ByRef out4 As Single(),
                                ByRef inn5 As Single(), ByRef out5 As Single(), ByRef inn6 As Single(), ByRef out6 As Single(),
                                ByRef gain As Single(), ByRef offset As Single(), ByRef dauType As Short(),
                                ByRef dau As String(), ByRef channel As Short(), ByRef status As Short())
            Fill(name, kind, "name")
            Fill(input, kind, "input")
            Fill(output, kind, "output")
            Fill(inn1, kind, "inn1")
            Fill(out1, kind, "out1")
            Fill(inn2, kind, "inn2")
            Fill(out2, kind, "out2")
            Fill(inn3, kind, "inn3")
            Fill(out3, kind, "out3")
            Fill(inn4, kind, "inn4")
            Fill(out4, kind, "out4")
            Fill(inn5, kind, "inn5")
            Fill(out5, kind, "out5")
            Fill(inn6, kind, "inn6")
            Fill(out6, kind, "out6")
            Fill(gain, kind, "gain")
            Fill(offset, kind, "offset")
            Fill(dauType, kind, "dautype")
            Fill(dau, kind, "dau")
            Fill(channel, kind, "channel")
            Fill(status, kind, "status")
        End Sub

        Public Function GetAlarmList(ByRef alarms As String) As Short
            alarms = Value(Of String)(Items("ship")(0), "alarms")
            Return 1
        End Function

        ''' <summary>Removes the accepted code from the alarm list; 0 when the list has no such code.</summary>
        Public Function RequestAccept(user As String, code As String, ByRef havedata As Integer) As Short
            Dim s = Items("ship")(0)
            Dim alarms = Value(Of String)(s, "alarms").Split(","c).ToList
            If Not alarms.Remove(code) Then Return 0
            s("alarms") = String.Join(",", alarms)
            Return 1
        End Function

        ''' <summary>
        ''' Stores the value in the element and key that the code names for component compnr, so the
        ''' getter that reads that key answers it afterwards. 0 for a code it does not know.
        ''' </summary>
        Public Function RequestSetVal(user As String, compnr As Integer, code As String, newValue As Single, ByRef havedata As Integer) As Short
            Dim keys As New Dictionary(Of String, String) From {
                {"DE", "tank density"}, {"TAL", "tank aplcf"}, {"TCT", "tank cltcf"},
                {"LB", "level halarm"}, {"LC", "level lalarm"}, {"LE", "level halarmpct"}, {"LF", "level lalarmpct"},
                {"LAM", "level apmp"}, {"LCM", "level clmp"}, {"LM1", "level meof1"}, {"LM2", "level meof2"},
                {"DM1", "dens meof1"}, {"DM2", "dens meof2"}, {"DRL", "draft aplcf"}, {"DRT", "draft cltcf"},
                {"DRA", "draftdev apmp"}, {"DRC", "draftdev clmp"}, {"DRM", "draftdev meof"}}
            Try
                Dim tank = If(compnr <= Items("tank").Count, Item("tank", compnr), Nothing)
                If keys.ContainsKey(code) Then
                    Dim target = keys(code).Split(" "c)
                    Dim e As Dictionary(Of String, String)
                    Select Case target(0)
                        Case "tank" : e = tank
                        Case "level" : e = Item("level", tank("lref"))
                        Case "dens" : e = Item("dens", tank("dref"))
                        Case "draft" : e = Item("draft", compnr)
                        Case Else : e = Item("draftdev", Item("draft", compnr)("ddrref"))
                    End Select
                    SetValue(e, target(1), newValue)
                    Return 1
                End If
                ' Sensor codes: device prefix (LP, LR, DP, DR of a tank; DRP, DRR of a draft), then
                ' G gain, F offset, W raw input, or I/O with point number of a linearization table,
                ' with the sensor number 1 or 2 before the point where the device has two.
                Dim device As Dictionary(Of String, String), refKey As String, sensorKind As String, rest As String
                If code.StartsWith("DRP") OrElse code.StartsWith("DRR") Then
                    device = Item("draftdev", Item("draft", compnr)("ddrref"))
                    refKey = "drref"
                    sensorKind = code.Substring(2, 1)
                    rest = code.Substring(3)
                Else
                    device = If(code.StartsWith("L"), Item("level", tank("lref")), Item("dens", tank("dref")))
                    refKey = If(code.StartsWith("L"), "lref", "deref")
                    sensorKind = code.Substring(1, 1)
                    rest = code.Substring(2)
                End If
                Dim digits = rest.Substring(1)
                Dim sensorNo = "1", key As String
                Select Case rest(0)
                    Case "G"c, "F"c, "W"c
                        key = If(rest(0) = "G"c, "gain", If(rest(0) = "F"c, "offset", "input"))
                        If digits <> "" Then sensorNo = digits
                    Case "I"c, "O"c
                        If digits.Length = 2 Then sensorNo = digits.Substring(0, 1)
                        key = If(rest(0) = "I"c, "inn", "out") & digits.Substring(digits.Length - 1)
                    Case Else
                        Return 0
                End Select
                If refKey <> "drref" Then refKey &= sensorNo
                SetValue(Item(If(sensorKind = "P", "press", "radar"), device(refKey)), key, newValue)
                Return 1
            Catch ex As Exception
                Console.Error.WriteLine("Gauging system: " & code & " on " & compnr & " refused: " & ex.Message)
                Return 0
            End Try
        End Function
    End Class
End Namespace

Imports System.Diagnostics
Imports System.Threading

' J1 to J3: start, sessions and restart of the program.
<Collection("Program")>
Public Class ProgramTests
    Private ReadOnly program As SharedProgram

    Public Sub New(program As SharedProgram)
        Me.program = program
    End Sub

    <Fact>
    Public Sub J1_StartOpensTheWindowAndConnectsEveryPart()
        Dim windows = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd
        Assert.Contains("""GENERAL MANAGER     version: ", windows)
        Using c As New Client(program.WsPort)
            Plc.Write(program.WashmasterPort, 12348, 17)
            Assert.True(Eventually.Within(5, Function()
                                                 c.Send("{""getPlcData"":0}")
                                                 Return c.Reply("setPlcData").Split(","c)(7) = "17"
                                             End Function))
            Assert.Equal("1234", c.Ask("{""getShipData"":0}", "setShipData")("orderNrKsa").ToString)
            Assert.Equal(2, c.Ask("{""getMoteData"":0}", "setMoteData").Count)
            c.Send("{""getSmPlcData"":0}")
            Assert.Equal(19, c.Reply("setSmPlcData").Split(","c).Length)
        End Using
    End Sub

    <Fact>
    Public Sub J2_EverySessionHasItsMessagesEchoed()
        Using first As New Client(program.WsPort)
            Using second As New Client(program.WsPort)
                second.Send("{""hello"":2}")
                Assert.Equal("{""hello"":2}", second.Reply("echo"))
            End Using
            first.Send("{""hello"":1}")
            Assert.Equal("{""hello"":1}", first.Reply("echo"))
        End Using
        Using again As New Client(program.WsPort)
            again.Send("{""getReportData"":0}")
            Assert.NotNull(again.Reply("setReportData"))
        End Using
    End Sub
End Class

Public Class RestartTests
    <Fact>
    Public Sub J3_RestartManagerStartsANewProgramOnTheSamePort()
        Using program As New RunningProgram()
            Using c As New Client(program.WsPort)
                c.Send("{""restartManager"":0}")
            End Using
            Assert.True(program.Program.WaitForExit(20000))
            program.WaitForServer()
            Assert.Single(program.ProgramIds())
            Using c As New Client(program.WsPort)
                c.Send("{""getPlcData"":0}")
                Assert.NotNull(c.Reply("setPlcData"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub J1_WithoutTheShipmasterPlcTheRestStillStarts()
        Using program As New RunningProgram(startShipmasterPlc:=False)
            Using c As New Client(program.WsPort)
                c.Send("{""getPlcData"":0}")
                Assert.Equal("0,0,0,0,0,0,0,0", c.Reply("setPlcData"))
                Assert.Equal(3, c.Ask("{""getKslTankData"":0}", "setKslTankData").Count)
            End Using
        End Using
    End Sub
End Class

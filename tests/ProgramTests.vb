Imports System.Diagnostics
Imports System.Threading

' Start, sessions and restart of the program.
<Collection("Program")>
Public Class ProgramTests
    Private ReadOnly program As SharedProgram

    Public Sub New(program As SharedProgram)
        Me.program = program
    End Sub

    <Fact>
    Public Sub StartOpensTheWindowAndConnectsEveryPart()
        Dim windows = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd
        Assert.Contains("""GENERAL MANAGER     version: ", windows)
        Using c As New Client(program.WsPort)
            Plc.Write(program.WashmasterPort, 12348, 17)
            Assert.True(Eventually.Within(15, Function()
                                                 c.Send("{""getPlcData"":0}")
                                                 Return CInt(JArray.Parse(c.Reply("setPlcData"))(7)) = 17
                                             End Function))
            Assert.Equal("1234", c.Ask("{""getShipData"":0}", "setShipData")("orderNrKsa").ToString)
            Assert.Equal(2, c.Ask("{""getMoteData"":0}", "setMoteData").Count)
            Assert.Equal(19, c.Ask("{""getSmPlcData"":0}", "setSmPlcData").Count)
        End Using
    End Sub

    <Fact>
    Public Sub EverySessionHasItsMessagesEchoed()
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

    <Fact>
    Public Sub SubscribedClientsThatDropDuringThePushDoNotEndTheProgram()
        Using c As New Client(program.WsPort)
            c.Send("{""setTcmSubscriptionOn"":0}")
            Dim dropping = Enumerable.Range(1, 6).Select(Function(i) RawSubscriber()).ToList
            Thread.Sleep(500)
            ' Each connect and message is first written to the event log (about 0.25 s a line under
            ' Mono once it is full), so the subscription can take several seconds to register.
            Assert.NotNull(c.Reply("setTcmSubscriptionData", 30))
            ' The push has reached the first session and goes on to the others: they drop now.
            For Each tcp In dropping
                tcp.Client.LingerState = New Net.Sockets.LingerOption(True, 0)
                tcp.Close()
            Next
            Assert.NotNull(c.Reply("setTcmSubscriptionData", 10))
        End Using
        Assert.False(program.Program.HasExited)
        Using other As New Client(program.WsPort)
            other.Ask("{""getTcmData"":{""tcmId"":1}}", "setTcmData")
        End Using
    End Sub

    ''' <summary>A client on a bare socket that subscribes and can go away without a close frame.</summary>
    Private Function RawSubscriber() As Net.Sockets.TcpClient
        Dim tcp As New Net.Sockets.TcpClient("127.0.0.1", program.WsPort)
        Dim stream = tcp.GetStream
        Dim request = Text.Encoding.ASCII.GetBytes("GET / HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:" & program.WsPort & vbCrLf & "Upgrade: websocket" & vbCrLf &
                                                   "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Key: dGhlIHNhbXBsZSBub25jZQ==" & vbCrLf &
                                                   "Sec-WebSocket-Version: 13" & vbCrLf & vbCrLf)
        stream.Write(request, 0, request.Length)
        stream.Read(New Byte(1023) {}, 0, 1024)
        ' A masked text frame whose mask key is zero, so the payload stands as it is.
        Dim frame As New List(Of Byte) From {&H81, CByte(&H80 Or 26), 0, 0, 0, 0}
        frame.AddRange(Text.Encoding.ASCII.GetBytes("{""setTcmSubscriptionOn"":0}"))
        stream.Write(frame.ToArray, 0, frame.Count)
        Return tcp
    End Function
End Class

Public Class RestartTests
    <Fact>
    Public Sub RestartManagerStartsANewProgramOnTheSamePort()
        Using program As New RunningProgram()
            Using c As New Client(program.WsPort)
                c.Send("{""restartManager"":0}")
                ' Closed only once the program has the message: under load a close right behind it
                ' reached the server first, which then dropped the message.
                Assert.NotNull(c.Reply("echo"))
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
    Public Sub WithoutTheShipmasterPlcTheRestStillStarts()
        Using program As New RunningProgram(startShipmasterPlc:=False)
            Using c As New Client(program.WsPort)
                c.Send("{""getPlcData"":0}")
                Assert.Equal("[0,0,0,0,0,0,0,0]", c.Reply("setPlcData"))
                Assert.Equal(3, c.Ask("{""getKslTankData"":0}", "setKslTankData").Count)
            End Using
        End Using
    End Sub
End Class

Imports System.IO

' The mote gateway.
<Collection("Program")>
Public Class MoteTests
    ''' <summary>
    ''' The fixture shared by this collection's tests, giving the WebSocket port, the data folder
    ''' and the console output of one running program.
    ''' </summary>
    Private ReadOnly program As SharedProgram

    Public Sub New(program As SharedProgram)
        Me.program = program
    End Sub

    <Fact>
    Public Sub MoteReadingsAndCommandsPassThroughTheGateway()
        Using c As New Client(program.WsPort)
            ' getMoteData is answered with a setMoteData array whose entries carry the readings
            ' listed in motes.txt.
            Dim motes = c.Ask("{""getMoteData"":0}", "setMoteData")
            Assert.Equal("00-17-0D-00-00-38-01-01", motes(0)("moteMac").ToString)
            Assert.Equal(45.0, CDbl(motes(0)("moteAna2")))
            Dim file = Path.Combine(program.Folder, "motes.txt")
            ' The value is matched with a space on each side so that only a whole field is
            ' replaced, not digits inside a longer number. The edited file stays in the shared
            ' folder for the collection's later tests, and the program picks it up by rereading
            ' the file, so the next assertion polls for up to 10 seconds.
            IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace(" 21.5 ", " 23.25 "))
            Assert.True(Eventually.Within(10, Function() CDbl(c.Ask("{""getMoteData"":0}", "setMoteData")(0)("moteTemp")) = 23.25))

            ' These commands get no reply, so their effect is checked through the lines the
            ' program writes to its output.
            c.Send("{""setMoteDigitalOutput"":{""moteId"":2,""moteMac"":""00-17-0D-00-00-38-01-02"",""moteDigOutAdress"":3,""moteDigOutValue"":1}}")
            c.Send("{""setMeshControl"":{""Control"":7}}")
            Assert.True(Eventually.Within(15, Function() program.Output.Contains("mote 00-17-0D-00-00-38-01-02 digital output 3 = 1") AndAlso
                                                        program.Output.Contains("mesh control 7")))
        End Using
    End Sub
End Class

Public Class AngleDetectionTests
    <Fact>
    Public Sub AnAngleChangeOverTheThresholdMarksTheMotesTcmRunning()
        ' Applied to the configuration XML before start: an angle change above 2 counts, angles
        ' are polled every 1000 ms and subscriptions update every 1000 ms.
        Dim configure = Sub(config As Xml.Linq.XDocument)
                            config.Root.Element("Washmaster").SetAttributeValue("AngleThreshold", "2")
                            config.Root.Element("Washmaster").SetAttributeValue("AnglePollTime", "1000")
                            config.Root.Element("DataManager").SetAttributeValue("SubscriptionUpdateInterval", "1000")
                        End Sub
        ' A program of its own, because it needs this configuration and it edits motes.txt and the
        ' TCM status table.
        Using program As New RunningProgram(configure)
            Dim file = Path.Combine(program.Folder, "motes.txt")
            ' Five seconds give several 1000 ms polls to take a first reading, with no change seen
            ' yet.
            Threading.Thread.Sleep(5000)
            Assert.Equal("0", program.Sql("select isRunning from actTcmStatus where tcmId=1"))
            ' Raises the reading from 45.0 to 50.0, a change of 5, which is above the threshold of
            ' 2.
            IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace(" 45.0 ", " 50.0 "))
            Assert.True(Eventually.Within(15, Function() program.Sql("select isRunning from actTcmStatus where tcmId=1") = "1"))
            ' Below the threshold the TCM counts as stopped.
            Assert.True(Eventually.Within(15, Function() program.Sql("select isRunning from actTcmStatus where tcmId=1") = "0"))
            ' TCM 2 stays stopped, so the change marks only TCM 1.
            Assert.Equal("0", program.Sql("select isRunning from actTcmStatus where tcmId=2"))
        End Using
    End Sub
End Class

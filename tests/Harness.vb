Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Linq

' The tests start programs that listen and poll: one at a time keeps their timing.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as its README starts it, in a folder of its own: a copy of the build output, the
''' two PLC stand-ins on free ports of this machine, then RalteRo.exe under Mono. Dispose ends the
''' processes it started, by their id, and a program that Restart started from that folder.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ralte-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly WsPort As Integer = FreePort()
    Public ReadOnly WashmasterPort As Integer = FreePort()
    Public ReadOnly ShipmasterPort As Integer = FreePort()
    Public Program As Process
    Private ReadOnly plcs As New List(Of Process)
    Private ReadOnly outputText As New Text.StringBuilder

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    Public Sub New(Optional configure As Action(Of XDocument) = Nothing, Optional startShipmasterPlc As Boolean = True)
        Dim build = Path.Combine(Root, "src", "bin", "Debug", "net48")
        Directory.CreateDirectory(Folder)
        For Each f In Directory.GetFiles(build)
            File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        Dim configFile = Path.Combine(Folder, "generalserverconf.xml")
        Dim config = XDocument.Load(configFile)
        config.Root.Element("Server").SetAttributeValue("wsPORT", WsPort)
        config.Root.Element("ModbusMaster").SetAttributeValue("mbmPORT", WashmasterPort)
        config.Root.Element("Shipmaster").SetAttributeValue("mbmPORT", ShipmasterPort)
        config.Root.Element("Shipmaster").SetAttributeValue("mbmPORTAux", FreePort())
        If configure IsNot Nothing Then configure(config)
        config.Save(configFile)

        StartPlc("washmaster-plc.txt", WashmasterPort)
        If startShipmasterPlc Then StartPlc("shipmaster-plc.txt", ShipmasterPort, config.Root.Element("Shipmaster").Attribute("mbmPORTAux").Value)
        Program = Start("mono", "RalteRo.exe", Folder)
        WaitForServer()
    End Sub

    ''' <summary>Ends the Washmaster PLC stand-in, so the program loses its link to it.</summary>
    Public Sub StopWashmasterPlc()
        plcs(0).Kill()
    End Sub

    Private Sub StartPlc(file As String, ParamArray ports As Object())
        Dim standIn = Path.Combine(Root, "stubs", "PlcStandIn", "bin", "Debug", "net48")
        plcs.Add(Start("mono", "PlcStandIn.exe " & file & " " & String.Join(" ", ports), standIn))
    End Sub

    Private Function Start(fileName As String, arguments As String, workingDirectory As String) As Process
        Dim info As New ProcessStartInfo(fileName, arguments) With {.WorkingDirectory = workingDirectory, .UseShellExecute = False,
                                                                   .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p = Process.Start(info)
        AddHandler p.OutputDataReceived, Sub(s, e) Append(e.Data)
        AddHandler p.ErrorDataReceived, Sub(s, e) Append(e.Data)
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    Private Sub Append(line As String)
        SyncLock outputText
            outputText.AppendLine(line)
        End SyncLock
    End Sub

    ''' <summary>What the program and the stand-ins have written to standard output and error.</summary>
    Public ReadOnly Property Output As String
        Get
            SyncLock outputText
                Return outputText.ToString
            End SyncLock
        End Get
    End Property

    Public Sub WaitForServer()
        Dim deadline = DateTime.Now.AddSeconds(90)
        Do
            Try
                Using c As New Client(WsPort)
                    Return
                End Using
            Catch ex As Exception
                If DateTime.Now > deadline Then Throw New TimeoutException("The program does not serve WebSocket: " & Output)
                Thread.Sleep(500)
            End Try
        Loop
    End Sub

    Private Shared ReadOnly portPicker As New Random()

    ''' <summary>A free port below Linux's ephemeral range (32768 up), so that no outgoing connection
    ''' takes it as its own local port before the program or a stand-in listens on it.</summary>
    Public Shared Function FreePort() As Integer
        Do
            Dim port As Integer
            SyncLock portPicker
                port = portPicker.Next(20000, 32768)
            End SyncLock
            Dim l As New TcpListener(IPAddress.Loopback, port)
            Try
                l.Start()
                l.Stop()
                Return port
            Catch ex As SocketException
            End Try
        Loop
    End Function

    ''' <summary>Runs a query on a database of the program's folder with the sqlite3 shell.</summary>
    Public Function Sql(query As String, Optional database As String = "washmaster.s3db") As String
        Dim p = Process.Start(New ProcessStartInfo("sqlite3", database & " """ & query & """") With {
                              .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim result = p.StandardOutput.ReadToEnd.Trim
        p.WaitForExit()
        Return result
    End Function

    ''' <summary>Ids of the processes running RalteRo.exe from this folder (a restarted program too).</summary>
    Public Function ProgramIds() As List(Of Integer)
        Dim ids As New List(Of Integer)
        For Each d In Directory.GetDirectories("/proc")
            Dim id As Integer
            If Not Integer.TryParse(Path.GetFileName(d), id) Then Continue For
            Try
                If File.ReadAllText(Path.Combine(d, "cmdline")).Contains(Folder & "/RalteRo.exe") OrElse id = Program.Id AndAlso Not Program.HasExited Then ids.Add(id)
            Catch ex As IOException
            End Try
        Next
        Return ids
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id In ProgramIds()
            Process.GetProcessById(id).Kill()
        Next
        For Each p In plcs
            If Not p.HasExited Then p.Kill()
        Next
        Thread.Sleep(500)
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>A WebSocket client of the program, as the HMI is.</summary>
Public Class Client
    Implements IDisposable
    Private ReadOnly socket As WebSocketSharp.WebSocket
    Public ReadOnly Messages As New BlockingCollection(Of String)

    Public Sub New(port As Integer)
        socket = New WebSocketSharp.WebSocket("ws://127.0.0.1:" & port & "/")
        AddHandler socket.OnMessage, Sub(s, e) Messages.Add(e.Data)
        socket.Connect()
        If socket.ReadyState <> WebSocketSharp.WebSocketState.Open Then Throw New IOException("not connected")
    End Sub

    Public Sub Send(message As String)
        socket.Send(message)
    End Sub

    ''' <summary>
    ''' The value of the next message {"name":value}, skipping others; Nothing when none comes.
    ''' </summary>
    Public Function Reply(name As String, Optional seconds As Integer = 15) As String
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Dim message As String = Nothing
        Do While Messages.TryTake(message, Math.Max(0, CInt((deadline - DateTime.Now).TotalMilliseconds)))
            If message.StartsWith("{""" & name & """:") Then Return message.Substring(name.Length + 4, message.Length - name.Length - 5)
        Loop
        Return Nothing
    End Function

    ''' <summary>Sends a request and answers the parsed value of its reply.</summary>
    Public Function Ask(request As String, replyName As String) As JToken
        Send(request)
        Dim value = Reply(replyName)
        Assert.NotNull(value)
        Return JToken.Parse(value)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        socket.Close()
    End Sub
End Class

''' <summary>Reads and writes the registers of a PLC stand-in as a Modbus TCP master.</summary>
Public Module Plc
    Public Function Read(port As Integer, address As Integer, count As Integer) As Integer()
        Dim answer = Transact(port, {3, CByte(address >> 8), CByte(address And 255), 0, CByte(count)})
        Return Enumerable.Range(0, count).Select(Function(i) CInt(answer(2 + 2 * i)) << 8 Or answer(3 + 2 * i)).ToArray
    End Function

    Public Sub Write(port As Integer, address As Integer, ParamArray values As Integer())
        Dim pdu As New List(Of Byte) From {16, CByte(address >> 8), CByte(address And 255), 0, CByte(values.Length), CByte(2 * values.Length)}
        For Each v In values
            pdu.AddRange({CByte(v >> 8), CByte(v And 255)})
        Next
        Transact(port, pdu.ToArray)
    End Sub

    Private Function Transact(port As Integer, pdu As Byte()) As Byte()
        Using tcp As New TcpClient("127.0.0.1", port)
            Dim stream = tcp.GetStream
            Dim frame As New List(Of Byte) From {0, 1, 0, 0, 0, CByte(pdu.Length + 1), 1}
            frame.AddRange(pdu)
            stream.Write(frame.ToArray, 0, frame.Count)
            Dim buffer(259) As Byte
            Dim n = stream.Read(buffer, 0, buffer.Length)
            Return buffer.Skip(7).Take(n - 7).ToArray
        End Using
    End Function
End Module

Public Module Eventually
    ''' <summary>Polls the condition until it holds or the time is up, and answers its last result.</summary>
    Public Function Within(seconds As Integer, condition As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do
            If condition() Then Return True
            If DateTime.Now > deadline Then Return False
            Thread.Sleep(500)
        Loop
    End Function
End Module

''' <summary>One program shared by the tests of the "Program" collection, which run one after another.</summary>
<CollectionDefinition("Program")>
Public Class SharedProgram
    Inherits RunningProgram
    Implements ICollectionFixture(Of SharedProgram)
End Class

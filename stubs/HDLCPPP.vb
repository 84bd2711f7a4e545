' Stand-in for the wireless mote gateway's COM class HDLCPPP.clsMoteData. There is no COM here and
' the gateway with its motes is a device: the readings come from the plain text file motes.txt
' beside the program, read again on every call, one mote a line (MAC, temperature, analog 1 to 5).
' Commands for the motes are kept and shown on standard output. Each call answers nonzero on
' success and 0 on failure.
Imports System.Globalization
Imports System.IO

Namespace Global.HDLCPPP
    Public Class clsMoteData
        Private digitalOutputs As New Dictionary(Of String, Integer)
        Private control As Integer

        Private Function Motes() As List(Of String())
            Dim lines = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "motes.txt"))
            Return lines.Select(Function(l) l.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)) _
                        .Where(Function(w) w.Length = 7 AndAlso Not w(0).StartsWith("#")).ToList
        End Function

        Public Function GetMoteData1(ByRef macs As String(), ByRef temperatures As Single(), ByRef ana1 As Single(), ByRef ana2 As Single(),
                                     ByRef ana3 As Single(), ByRef ana4 As Single(), ByRef ana5 As Single()) As Short
            Try
                Dim m = Motes()
                macs = m.Select(Function(w) w(0)).ToArray
                Dim columns = Enumerable.Range(1, 6).Select(Function(c) m.Select(Function(w) Single.Parse(w(c), CultureInfo.InvariantCulture)).ToArray).ToArray
                temperatures = columns(0)
                ana1 = columns(1)
                ana2 = columns(2)
                ana3 = columns(3)
                ana4 = columns(4)
                ana5 = columns(5)
                Return 1
            Catch ex As Exception
                Console.Error.WriteLine("Mote gateway: " & ex.Message)
                Return 0
            End Try
        End Function

        Public Function SetMoteDigOut1(mac As String, address As Integer, value As Integer) As Short
            If Not Motes().Any(Function(w) w(0) = mac) Then Return 0
            digitalOutputs(mac & "/" & address) = value
            Console.WriteLine("Mote gateway: mote " & mac & " digital output " & address & " = " & value)
            Return 1
        End Function

        Public Function Control1(control As Integer) As Short
            Me.control = control
            Console.WriteLine("Mote gateway: mesh control " & control)
            Return 1
        End Function
    End Class
End Namespace

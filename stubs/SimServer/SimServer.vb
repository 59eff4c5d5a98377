' Stand-in for the 3D simulation program of the handling cell, which can't be had here. It holds
' objects with their positions, variables and which object rides on which, and speaks the
' program's protocol: commands on 127.0.0.1:31285, events on 127.0.0.1:31286.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module SimServer
    Private ReadOnly Positions As New Dictionary(Of String, Double())
    Private ReadOnly Variables As New Dictionary(Of String, String)
    Private ReadOnly Carriers As New Dictionary(Of String, String)
    Private ReadOnly EventWriters As New List(Of StreamWriter)
    Private ReadOnly Gate As New Object

    ' SimServer [scene file]: runs the scene's lines, serves, and runs each line typed as a command.
    Sub Main(ByVal args As String())
        If args.Length > 0 Then
            For Each line In File.ReadAllLines(args(0))
                Execute(line)
            Next
        End If
        Listen()
        Dim typed As String = Console.ReadLine()
        Do While typed IsNot Nothing
            Execute(typed)
            typed = Console.ReadLine()
        Loop
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Listen()
        Dim commands As New TcpListener(IPAddress.Loopback, 31285)
        Dim events As New TcpListener(IPAddress.Loopback, 31286)
        commands.Start()
        events.Start()
        Background(Sub()
                       Do
                           Dim client As TcpClient = commands.AcceptTcpClient()
                           Background(Sub() Serve(client))
                       Loop
                   End Sub)
        Background(Sub()
                       Do
                           Dim writer As New StreamWriter(events.AcceptTcpClient().GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                           SyncLock Gate
                               EventWriters.Add(writer)
                           End SyncLock
                       Loop
                   End Sub)
    End Sub

    Private Sub Background(ByVal work As ThreadStart)
        Dim worker As New Thread(work) With {.IsBackground = True}
        worker.Start()
    End Sub

    ' Answers each command line of one client until it closes its connection.
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Try
                Dim reader As New StreamReader(client.GetStream())
                Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                Dim line As String = reader.ReadLine()
                Do While line IsNot Nothing
                    writer.WriteLine(Execute(line))
                    line = reader.ReadLine()
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Runs one command line and returns its answer line; "-1" for what it can't do.
    Public Function Execute(ByVal line As String) As String
        Dim f As String() = line.Split(";"c)
        Dim answer As String = "-1"
        SyncLock Gate
            Try
                Select Case f(0)
                    Case "41"
                        answer = "0"
                    Case "61"
                        If Variables.ContainsKey(f(1)) Then answer = Variables(f(1))
                    Case "62"
                        Variables(f(1)) = f(2)
                        Notify("60;" & f(1) & ";" & f(2))
                        answer = "0"
                    Case "102"
                        If Positions.ContainsKey(f(1)) Then
                            answer = String.Join(";", Positions(f(1)).Select(Function(v) v.ToString(CultureInfo.InvariantCulture)))
                        End If
                    Case "103"
                        MoveTo(f(1), {Number(f(2)), Number(f(3)), Number(f(4))})
                        answer = "0"
                    Case "140"
                        If Positions.ContainsKey(f(1)) And Positions.ContainsKey(f(2)) Then
                            Carriers(f(1)) = f(2)
                            answer = "0"
                        End If
                    Case "141"
                        If Positions.ContainsKey(f(1)) Then
                            Carriers.Remove(f(1))
                            answer = "0"
                        End If
                End Select
            Catch ex As Exception When TypeOf ex Is IndexOutOfRangeException Or TypeOf ex Is FormatException
                ' Too few fields, or a number that can't be read.
            End Try
        End SyncLock
        Console.WriteLine(line & " -> " & answer)
        Return answer
    End Function

    Private Function Number(ByVal text As String) As Double
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    ' Creates or moves the object, and moves whatever rides on it by the same offset.
    Private Sub MoveTo(ByVal name As String, ByVal target As Double())
        Dim offset As Double() = {0, 0, 0}
        If Positions.ContainsKey(name) Then offset = target.Select(Function(v, i) v - Positions(name)(i)).ToArray()
        Positions(name) = target
        For Each rider In Carriers.Where(Function(c) c.Value = name).Select(Function(c) c.Key).ToList()
            MoveTo(rider, Positions(rider).Select(Function(v, i) v + offset(i)).ToArray())
        Next
    End Sub

    ' Sends an event line to every event client; a client that has gone is dropped.
    Private Sub Notify(ByVal message As String)
        For Each writer In EventWriters.ToList()
            Try
                writer.WriteLine(message)
            Catch ex As IOException
                EventWriters.Remove(writer)
            End Try
        Next
    End Sub
End Module

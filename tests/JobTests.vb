Imports System.Globalization
Imports System.Threading
Imports BeEntLaden_01
Imports Xunit
Imports Sim = SimServer.SimServer

' Each test opens the window with the stand-in simulation listening in this process. The tests of
' one class never run at the same time, so they share its ports.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test and disposes it afterwards, so each
    ''' test gets its own window.
    ''' </summary>
    Private ReadOnly Window As New Form1()

    ''' <summary>
    ''' A shared constructor runs once for the class, so the two listeners start only once; starting
    ''' a second listener on the same ports would fail.
    ''' </summary>
    Shared Sub New()
        Sim.Listen()
    End Sub

    Public Sub New()
        Window.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Close()
    End Sub

    ''' <summary>
    ''' Calls Execute directly in this process and parses its "x;y;z" answer; an unknown name
    ''' answers "-1", giving the one-element array {-1}.
    ''' </summary>
    Private Shared Function Position(ByVal name As String) As Double()
        Return Sim.Execute("102;" & name).Split(";"c).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray()
    End Function

    ' Pumps the window's messages for the given seconds, or until done answers True.
    Private Shared Sub Pump(ByVal seconds As Double, Optional ByVal done As Func(Of Boolean) = Nothing)
        Dim ends As Date = Date.Now.AddSeconds(seconds)
        ' The deadline ends the wait even when done never turns True.
        Do Until Date.Now > ends OrElse (done IsNot Nothing AndAlso done())
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub ConnectLoadsTheContainerOntoTheWagon()
        ' 141 detaches the container from whatever it rode on in an earlier test; it answers "-1"
        ' if the container doesn't exist yet.
        Sim.Execute("141;Container1")
        Sim.Execute("103;Container1;0;0;0")
        Sim.Execute("103;CWagon1;2;1;-3")
        Sim.Execute("62;VCStop;0")

        Window.BConnect.PerformClick()

        Dim c As Double() = Position("Container1")
        Assert.Equal(2, c(0), 0.2)
        Assert.Equal(1, c(1), 0.2)
        Assert.Equal(0, c(2), 0.2)
        Assert.Equal("1", Sim.Execute("61;VCStop"))
        Assert.False(Window.BConnect.Enabled)
        Assert.True(Window.BDisconnect.Enabled)
        ' Riding on the wagon, the container follows it.
        Sim.Execute("103;CWagon1;3;1;-3")
        ' Moving the wagon from x 2 to 3 gives MoveTo the offset (1, 0, 0), which it also applies
        ' to each rider.
        Assert.Equal(3, Position("Container1")(0), 0.2)
    End Sub

    <Fact>
    Public Sub VCStopEventUnloadsTheContainer()
        Sim.Execute("141;Container1")
        Sim.Execute("103;CWagon1;2;3;-3")
        Sim.Execute("103;Container1;2;3;0")
        Sim.Execute("140;Container1;CWagon1")
        Sim.Execute("62;VCStop;1")
        Window.BConnect.PerformClick()

        Sim.Execute("62;VCStop;1")
        Pump(0.5)
        Assert.Equal(2, Position("Container1")(0), 0.001)

        Sim.Execute("62;VCStop;0")
        ' Waits up to 30 seconds for the window to set VCStop back to "1".
        Pump(30, Function() Sim.Execute("61;VCStop") = "1")

        Dim c As Double() = Position("Container1")
        Assert.Equal(-48, c(0), 0.2)
        Assert.Equal(-97, c(1), 0.2)
        Assert.Equal(0, c(2), 0.2)
        Assert.Equal("1", Sim.Execute("61;VCStop"))
        ' Riding on nothing, the container stays when the wagon moves.
        Sim.Execute("103;CWagon1;0;0;-3")
        ' The wagon's move leaves the container at x -48, so it is no longer listed as riding on
        ' the wagon.
        Assert.Equal(-48, Position("Container1")(0), 0.2)
    End Sub

    <Fact>
    Public Sub DisconnectEndsTheRuns()
        Sim.Execute("141;Container1")
        Sim.Execute("103;Container1;0;0;0")
        Sim.Execute("103;CWagon1;2;1;-3")
        Sim.Execute("62;VCStop;1")
        Window.BConnect.PerformClick()

        Window.BDisconnect.PerformClick()

        Assert.True(Window.BConnect.Enabled)
        Assert.False(Window.BDisconnect.Enabled)
        Sim.Execute("62;VCStop;0")
        Pump(1)
        ' Assert.Equal on arrays compares exactly, with no tolerance.
        Assert.Equal({0.0, 0.0, 0.0}, Position("Container1"))
    End Sub

    <Fact>
    Public Sub ConnectWithNothingListeningFails()
        ' Nothing listens on port 1, so the TcpClient constructor throws a SocketException, which
        ' Connect keeps in CE_Error before returning False.
        Assert.False(Clients.Connect("127.0.0.1", 1, 1))
        Assert.IsType(Of Net.Sockets.SocketException)(Clients.CE_Error)
    End Sub
End Class

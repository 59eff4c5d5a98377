Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The connection to the simulation: one TCP connection for commands and one for events, each
''' carrying lines of text ended by CR LF, with fields separated by ";".
''' </summary>
Module Clients
    Public Delegate Sub MBSEDelegate(ByVal EText As String)
    Public EventDelegat As MBSEDelegate
    Public CE_Error As Exception
    Public C_Parameter As String()
    Private CommandClient As TcpClient
    Private EventClient As TcpClient
    Private CommandReader As StreamReader
    Private CommandWriter As StreamWriter

    Public Function Connect(ByVal Host As String, ByVal CommandPort As Integer, ByVal EventPort As Integer) As Boolean
        Try
            CommandClient = New TcpClient(Host, CommandPort)
            EventClient = New TcpClient(Host, EventPort)
        Catch ex As Exception
            Disconnect()
            CE_Error = ex
            Return False
        End Try
        CommandReader = New StreamReader(CommandClient.GetStream())
        CommandWriter = New StreamWriter(CommandClient.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
        Dim EventReader As New StreamReader(EventClient.GetStream())
        Dim Reader As New Thread(Sub() ReadEvents(EventReader)) With {.IsBackground = True}
        Reader.Start()
        Return True
    End Function

    ' Hands each event line to EventDelegat, until the event connection is closed.
    Private Sub ReadEvents(ByVal EventReader As StreamReader)
        Try
            Dim EText As String = EventReader.ReadLine()
            Do While EText IsNot Nothing
                EventDelegat(EText)
                EText = EventReader.ReadLine()
            Loop
        Catch ex As Exception
            ' The connection was closed by Disconnect, or the window that took the events is gone.
        End Try
    End Sub

    ' Sends one command and leaves the fields of its answer in C_Parameter.
    Public Sub Send_Command(ByVal Command As String)
        CommandWriter.WriteLine(Command)
        C_Parameter = CommandReader.ReadLine().Split(";"c)
    End Sub

    Public Sub Disconnect()
        If CommandClient IsNot Nothing Then CommandClient.Close()
        If EventClient IsNot Nothing Then EventClient.Close()
    End Sub
End Module

' Moves the object Container1 by sending text commands through Clients and reading their replies
' from Clients.C_Parameter. Connecting reads VCStop and runs Laden at once when it is 0. After
' that, each event "60;VCStop;0" runs Laden again. Laden reads the positions of Container1 and
' CWagon1 with command 102 and chooses one of two paths by comparing x and y. It then streams 103
' position commands in 0.2-unit steps and ends by sending "62;VCStop;1".
Imports System.Threading

Public Class Form1
    Private SetEventMain As New Clients.MBSEDelegate(AddressOf EventEvaluate)
    Dim VCStop As Single
    Private PC1(3) As Single
    Private PWC1(3) As Single
    Private Command As String
    Dim xist As Single
    Dim xsoll As Single
    Dim yist As Single
    Dim ysoll As Single
    Dim zist As Single
    Dim zsoll As Single
    Dim schritt As Single
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Clients hands each event text to this delegate, and MBSEvent passes it on to
        ' EventEvaluate.
        Clients.EventDelegat = New Clients.MBSEDelegate(AddressOf MBSEvent)
        BConnect.Enabled = True
        BDisconnect.Enabled = False
    End Sub
    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Clients.Disconnect()
    End Sub
    Public Sub MBSEvent(ByVal EText As String)
        ' Invoke runs EventEvaluate on the form's thread and waits for it, so the caller blocks
        ' until any Laden run has finished.
        Me.Invoke(SetEventMain, New Object() {EText})
    End Sub
    Private Sub EventEvaluate(ByVal EText As String)
        ' Event text is semicolon-separated fields. Fields 1 and 2 are read only for code "60", so
        ' a "60" event with fewer fields throws.
        Dim es As String() = EText.Split(";"c)
        Select Case es(0)
            Case "60"
                If es(1) = "VCStop" And es(2) = "0" Then
                    Laden()
                End If
        End Select
    End Sub
    Private Sub Laden()
        Thread.Sleep(250)
        ' Each read of C_Parameter happens after a 102 query, so it holds that object's x, y and
        ' z. Val gives 0 for text that is not a number.
        Clients.Send_Command("102;Container1")
        xist = Val(Clients.C_Parameter(0))
        yist = Val(Clients.C_Parameter(1))
        zist = Val(Clients.C_Parameter(2))
        Clients.Send_Command("102;CWagon1")
        xsoll = Val(Clients.C_Parameter(0))
        ysoll = Val(Clients.C_Parameter(1))
        ' The target height is the wagon's z plus 13. For example, a wagon z of 5 gives 18.
        zsoll = Val(Clients.C_Parameter(2)) + 10 + 3
        ' The test is strict, so x or y must differ by less than 2. A difference of exactly 2
        ' takes the Else path.
        If xist - 2 < xsoll And xist + 2 > xsoll And yist - 2 < ysoll And yist + 2 > ysoll Then
            Clients.Send_Command("141;Container1")
            ' The container rises 10, then moves 100 back in y and 50 back in x, starting from its
            ' own position.
            xsoll = xist - 50
            ysoll = yist - 100
            zsoll = zist + 10

            schritt = 0.2
            If zsoll - zist < 0 Then
                schritt = -schritt
            End If
            ' The step sign follows the direction of travel. The loop stops at the last step that
            ' does not pass the target, so it can end up to 0.2 short. From z 5 to 4.5 it sends 5,
            ' 4.8 and 4.6.
            For iz = zist To zsoll Step schritt
                Command = "103;Container1;" & xist.ToString & ";" & yist.ToString & ";" & iz.ToString
                ' Single.ToString uses the current culture, so a decimal comma is turned into the
                ' period the commands use.
                Command = Command.Replace(",", ".")
                Clients.Send_Command(Command)
                ' Each 15 ms pause makes the speed about 13 units per second.
                Thread.Sleep(15)
            Next

            schritt = 0.2
            If ysoll - yist < 0 Then
                schritt = -schritt
            End If
            For iy = yist To ysoll Step schritt
                Command = "103;Container1;" & xist.ToString & ";" & iy.ToString & ";" & zsoll.ToString
                Command = Command.Replace(",", ".")
                Clients.Send_Command(Command)
                Thread.Sleep(15)
            Next

            schritt = 0.2
            If xsoll - xist < 0 Then
                schritt = -schritt
            End If
            For ix = xist To xsoll Step schritt
                Command = "103;Container1;" & ix.ToString & ";" & ysoll.ToString & ";" & zsoll.ToString
                Command = Command.Replace(",", ".")
                Clients.Send_Command(Command)
                Thread.Sleep(15)
            Next

            zist = zsoll
            ' The last leg lowers the container from the raised height to z 0.
            zsoll = 0

            schritt = 0.2
            If zsoll - zist < 0 Then
                schritt = -schritt
            End If
            For iz = zist To zsoll Step schritt
                Command = "103;Container1;" & xsoll.ToString & ";" & ysoll.ToString & ";" & iz.ToString
                Command = Command.Replace(",", ".")
                Clients.Send_Command(Command)
                Thread.Sleep(15)
            Next

            Clients.Send_Command("62;VCStop;1")

        Else

            ' First the height changes to the wagon's z plus 13, then x and y move to the wagon.
            schritt = 0.2
            If zsoll - zist < 0 Then
                schritt = -schritt
            End If
            For iz = zist To zsoll Step schritt
                Command = "103;Container1;" & xist.ToString & ";" & yist.ToString & ";" & iz.ToString
                Command = Command.Replace(",", ".")
                Clients.Send_Command(Command)
                Thread.Sleep(15)
            Next

            schritt = 0.2
            If xsoll - xist < 0 Then
                schritt = -schritt
            End If
            For ix = xist To xsoll Step schritt
                Command = "103;Container1;" & ix.ToString & ";" & yist.ToString & ";" & zsoll.ToString
                Command = Command.Replace(",", ".")
                Clients.Send_Command(Command)
                Thread.Sleep(15)
            Next

            schritt = 0.2
            If ysoll - yist < 0 Then
                schritt = -schritt
            End If
            For iy = yist To ysoll Step schritt
                Command = "103;Container1;" & xsoll.ToString & ";" & iy.ToString & ";" & zsoll.ToString
                Command = Command.Replace(",", ".")
                Clients.Send_Command(Command)
                Thread.Sleep(15)
            Next

            zist = zsoll
            ' Lowering by 10 leaves the container at the wagon's z plus 3.
            zsoll = zsoll - 10

            schritt = 0.2
            If zsoll - zist < 0 Then
                schritt = -schritt
            End If
            For iz = zist To zsoll Step schritt
                Command = "103;Container1;" & xsoll.ToString & ";" & ysoll.ToString & ";" & iz.ToString
                Command = Command.Replace(",", ".")
                Clients.Send_Command(Command)
                Thread.Sleep(15)
            Next

            ' Command 140 names both Container1 and CWagon1. It is sent only after the final
            ' descent.
            Clients.Send_Command("140;Container1;CWagon1")
            Clients.Send_Command("62;VCStop;1")

        End If

    End Sub
    Private Sub BConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BConnect.Click
        ' A False result means the connection failed, and CE_Error holds the reason.
        If Clients.Connect("127.0.0.1", 31285, 31286) = False Then
            MessageBox.Show(Clients.CE_Error.Message, "Verbindingsfehler", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            BConnect.Enabled = False
            BDisconnect.Enabled = True
            Clients.Send_Command("41;0")
            Clients.Send_Command("61;VCStop")
            ' Command 61 asks for the value of VCStop. When the reply is 0, Laden starts without
            ' waiting for an event.
            VCStop = Clients.C_Parameter(0)
            If VCStop = 0 Then
                Laden()
            End If
        End If
    End Sub
    Private Sub BDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BDisconnect.Click
        Clients.Disconnect()
        BConnect.Enabled = True
        BDisconnect.Enabled = False
    End Sub
End Class

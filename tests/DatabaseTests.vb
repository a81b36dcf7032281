''' <summary>Runs the SQL Server stand-in on port 1433, the port that bms_conn.cfg names.</summary>
Public Class StandIn
    Implements IDisposable
    Public ReadOnly SmtpPort As Integer
    Public ReadOnly Output As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly Server As Process

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        SmtpPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = New Process()
        Server.StartInfo = New ProcessStartInfo("mono", """" & AppDomain.CurrentDomain.BaseDirectory & "/SqlServer.exe"" 1433 " & SmtpPort) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        AddHandler Server.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then Output.Enqueue(e.Data)
        Server.Start()
        Server.BeginOutputReadLine()
        WaitFor("SQL Server stand-in listening on 127.0.0.1:1433")
        ' A failed Open before (the fallback test) leaves the pool failing at once for a while.
        SqlClient.SqlConnection.ClearAllPools()
    End Sub

    Public Sub WaitFor(ByVal line As String)
        Assert.True(Threading.SpinWait.SpinUntil(Function() Output.Contains(line), 10000), "stand-in printed no " & line)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
    End Sub
End Class

Public Class DatabaseTests
    Inherits TestHost
    Implements IClassFixture(Of StandIn)
    Private ReadOnly StandIn As StandIn

    Public Sub New(ByVal standIn As StandIn)
        Me.StandIn = standIn
    End Sub

    <Fact>
    Public Sub LogWritesTheEntryToTheDatabase()
        Dim common As New Global.Common.Common()
        common.Log("Test", "stored in the database", EventLogEntryType.Warning, Global.Common.Common.LogTarget.Database)
        StandIn.WaitFor("CreateEventLogEntry TypeId=2 Source=Test Computer=" & Environment.MachineName & " EventDesc=stored in the database")
    End Sub

    <Fact>
    Public Sub SendMailSendsTheMailThroughTheStoredProcedure()
        Dim listener As New TcpListener(IPAddress.Loopback, StandIn.SmtpPort)
        listener.Start()
        Try
            Dim received As Task(Of String) = Task.Run(Function() ReceiveOneMail(listener))
            Call New Global.Common.Common().SendMail("to@localhost", "A subject", "The body")
            Assert.True(received.Wait(10000))
            Assert.Contains("MAIL FROM:<edkb10@localhost>", received.Result)
            Assert.Contains("RCPT TO:<to@localhost>", received.Result)
            Assert.Contains("Subject: A subject", received.Result)
            Assert.Contains("The body", received.Result)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SendMailThrowsWhenTheMailServerCannotBeReached()
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Call New Global.Common.Common().SendMail("to@localhost", "A subject", "The body"))
        Assert.StartsWith("Mail konnte nicht versendet werden. ", ex.Message)
    End Sub

    ' A minimal SMTP server for one session: answers every command and returns what it was sent.
    Private Shared Function ReceiveOneMail(ByVal listener As TcpListener) As String
        Using client As TcpClient = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream())
            writer.AutoFlush = True
            writer.NewLine = vbCrLf
            Dim mail As New Text.StringBuilder()
            writer.WriteLine("220 localhost")
            Dim line As String = reader.ReadLine()
            While line IsNot Nothing AndAlso Not line.StartsWith("QUIT")
                mail.AppendLine(line)
                If line = "DATA" Then
                    writer.WriteLine("354 end with .")
                    line = reader.ReadLine()
                    While line <> "."
                        mail.AppendLine(line)
                        line = reader.ReadLine()
                    End While
                End If
                writer.WriteLine("250 OK")
                line = reader.ReadLine()
            End While
            writer.WriteLine("221 bye")
            Return mail.ToString()
        End Using
    End Function
End Class

' Stand-in for the SQL Server service: listens on 127.0.0.1 and serves each client connection
' (PRELOGIN, LOGIN7, SQL batches, RPC, attention) on its own thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main()
        Registry.Load()
        Server.Init()
        ' Binds the loopback address only, so unlike a SQL Server instance listening on TCP it
        ' cannot be reached from other machines.
        Dim listener As New TcpListener(IPAddress.Loopback, Settings.Port)
        listener.Start()
        Engine.Log($"listening on 127.0.0.1:{Settings.Port}, data {Settings.DataDir}, server name {Settings.ServerName}")
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{Settings.Port}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim th As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            th.Start()
        Loop
    End Sub

    Private Function NextSpid() As Integer
        SyncLock Server.Sessions
            Dim id = 51
            While Server.Sessions.ContainsKey(id) : id += 1 : End While
            Return id
        End SyncLock
    End Function

    Private Sub Serve(client As TcpClient)
        Dim s As Session = Nothing
        Dim packetSize = 4096
        Try
            client.NoDelay = True
            Dim ns = client.GetStream()
            Do
                Dim type As Byte, status As Byte
                Dim data = Tds.ReadMessage(ns, type, status)
                Select Case type
                    Case &H12
                        Tds.SendMessage(ns, 4, Tds.PreloginReply(), packetSize)
                    Case &H10
                        Dim lg = Tds.ParseLogin(data)
                        Dim w As New TdsWriter
                        Try
                            ' Integrated (SSPI) logins are always rejected here with error 18452,
                            ' unlike SQL Server, which can accept Windows authentication; only SQL
                            ' logins get through.
                            If lg.Sspi Then Throw New SqlError(18452, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.", 14)
                            Dim dftDb = Server.CheckLogin(lg.User, lg.Pwd)
                            Dim db = If(lg.Db = "", dftDb, lg.Db)
                            If Server.DbFile(db) Is Nothing Then Throw New SqlError(4060, $"Cannot open database ""{db}"" requested by the login. The login failed.", 11)
                            s = New Session With {.Login = CStr(Server.MasterScalar("SELECT name FROM __principals WHERE name=@p0", lg.User)),
                                .Socket = client, .Out = w}
                            s.OpenDatabase(db)
                            s.OriginalDatabase = s.Database
                            s.Spid = NextSpid()
                            Server.Sessions(s.Spid) = s
                            Server.MasterExec("INSERT OR REPLACE INTO __sessions VALUES(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p6, 'sleeping')",
                                              s.Spid, s.Login, s.Database, lg.Host, lg.App, lg.Pid, Server.NowText())
                            packetSize = Math.Max(512, Math.Min(32767, If(lg.PacketSize > 0, lg.PacketSize, 4096)))
                            w.EnvChange(1, s.Database, "master")
                            w.Message(False, 5701, 2, 0, $"Changed database context to '{s.Database}'.")
                            w.EnvCollation()
                            w.LoginAck()
                            w.EnvChange(4, packetSize.ToString(), "4096")
                            w.Done(&HFD, 0, 0, 0)
                            Engine.Log($"{s.Spid} login {s.Login} db {s.Database} app {lg.App}")
                            Tds.SendMessage(ns, 4, w.Buf.ToArray(), packetSize)
                        Catch ex As Exception
                            Dim e = Engine.MapError(ex)
                            Engine.Log($"login {lg.User} failed: {e.Number} {e.Message}")
                            If e.Number = 4060 Then w.Message(True, 4060, 1, 11, e.Message) : e = New SqlError(18456, $"Login failed for user '{lg.User}'.", 14)
                            w.Message(True, e.Number, 1, e.Cls, e.Message)
                            w.Done(&HFD, 2, 0, 0)
                            Tds.SendMessage(ns, 4, w.Buf.ToArray(), packetSize)
                            Exit Do
                        End Try
                    Case &H1, &H3
                        If s Is Nothing Then Exit Do
                        SyncLock s
                            s.Out = New TdsWriter
                            If (status And &H18) <> 0 Then s.OpenDatabase(s.OriginalDatabase) ' pooled connection reset (drops #tables)
                            If s.Conn Is Nothing Then s.OpenDatabase(If(s.Database, "master"))
                            Server.MasterExec("UPDATE __sessions SET last_batch=@p0, status='runnable' WHERE spid=@p1", Server.NowText(), s.Spid)
                            Dim h = BitConverter.ToInt32(data, 0) ' ALL_HEADERS
                            If type = &H1 Then Engine.Batch(s, Encoding.Unicode.GetString(data, h, data.Length - h)) Else Engine.Rpc(s, data)
                            Server.MasterExec("UPDATE __sessions SET status='sleeping' WHERE spid=@p0", s.Spid)
                            Tds.SendMessage(ns, 4, s.Out.Buf.ToArray(), packetSize)
                        End SyncLock
                    ' An attention is read only once the previous batch has finished on this
                    ' thread, so it just gets an acknowledging DONE; unlike SQL Server, it never
                    ' cancels a running batch.
                    Case &H6
                        Dim w As New TdsWriter
                        w.Done(&HFD, &H20, 0, 0)
                        Tds.SendMessage(ns, 4, w.Buf.ToArray(), packetSize)
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is EndOfStreamException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Engine.Log("connection error: " & ex.ToString())
        Finally
            If s IsNot Nothing Then
                Dim x As Session = Nothing
                Server.Sessions.TryRemove(s.Spid, x)
                Try
                    Server.MasterExec("DELETE FROM __sessions WHERE spid=@p0", s.Spid)
                Catch
                End Try
                SyncLock s
                    s.Close()
                End SyncLock
            End If
            client.Close()
        End Try
    End Sub
End Module

' A stand-in for SQL Server: the TCP listener on 127.0.0.1 and one TDS session per connection.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class StandInServer
    Implements IDisposable

    Private ReadOnly db As ScriptRunner
    Private listener As TcpListener
    Private ReadOnly clients As New List(Of TcpClient)
    Private stopping As Boolean

    ''' <summary>A fresh database built from the *.sql files of scriptsFolder.</summary>
    Public Sub New(scriptsFolder As String)
        db = New ScriptRunner(scriptsFolder)
    End Sub

    ''' <summary>Errors met while running the scripts (file: message).</summary>
    Public ReadOnly Property LoadErrors As List(Of String)
        Get
            Return db.LoadErrors
        End Get
    End Property

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Listens on 127.0.0.1:port (0 = a free port).</summary>
    Public Sub Start(port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "StandIn accept"}
        t.Start()
    End Sub

    Private Sub AcceptLoop()
        While Not stopping
            Dim c As TcpClient
            Try
                c = listener.AcceptTcpClient()
            Catch
                Exit While
            End Try
            c.NoDelay = True
            SyncLock clients : clients.Add(c) : End SyncLock
            Dim t As New Thread(Sub() Session(c)) With {.IsBackground = True, .Name = "StandIn session"}
            t.Start()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        stopping = True
        Try : listener?.Stop() : Catch : End Try
        SyncLock clients
            For Each c In clients
                Try : c.Close() : Catch : End Try
            Next
            clients.Clear()
        End SyncLock
        db.Dispose()
    End Sub

#Region " Session"
    Private Sub Session(c As TcpClient)
        Try
            Using s = c.GetStream()
                Do
                    Dim type As Byte, status As Byte
                    Dim msg = Tds.ReadMessage(s, type, status)
                    If msg Is Nothing Then Exit Do
                    Dim w As New TdsWriter()
                    Select Case type
                        Case &H12 : Tds.SendMessage(s, PreLogin()) : Continue Do
                        ' The LOGIN7 body is never read, so any login name, password or requested
                        ' database is accepted and the session starts in master; SQL Server checks
                        ' the credentials and switches to the requested database.
                        Case &H10 : Login(w)
                        Case &H1 : Batch(msg, w)
                        Case &H3 : Rpc(msg, w)
                        Case &H6 : w.Done(&HFD, &H20, 0, 0)
                        Case Else : Exit Do
                    End Select
                    Tds.SendMessage(s, w.ToArray())
                Loop
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is SocketException
        Finally
            SyncLock clients : clients.Remove(c) : End SyncLock
            c.Close()
        End Try
    End Sub

    Private Shared Function PreLogin() As Byte()
        Dim w As New TdsWriter()
        ' options: VERSION, ENCRYPTION, INSTOPT, THREADID, MARS; data after 5*5+1 = 26 bytes
        Dim opts = {(0, 6), (1, 1), (2, 1), (3, 4), (4, 1)}
        Dim off = 26
        For Each o In opts
            w.U8(o.Item1) : w.U8(off >> 8) : w.U8(off And &HFF) : w.U8(0) : w.U8(o.Item2)
            off += o.Item2
        Next
        w.U8(&HFF)
        w.Bytes(New Byte() {16, 0, 0, 1, 0, 0}) ' version
        w.U8(2)   ' ENCRYPT_NOT_SUP
        w.U8(0)   ' instance
        w.I32(0)  ' thread id
        w.U8(0)   ' no MARS
        Return w.ToArray()
    End Function

    Private Shared Sub Login(w As TdsWriter)
        w.EnvChange(1, "master", "master")
        w.Message(&HAB, 5701, 2, 0, "Changed database context to 'master'.", "", 1)
        w.EnvChangeCollation()
        w.EnvChange(2, "us_english", "")
        w.Message(&HAB, 5703, 1, 0, "Changed language setting to us_english.", "", 1)
        w.LoginAck()
        w.EnvChange(4, "8000", "8000")
        w.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Batch(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim sql = r.RestAsText()
        Try
            ' Every session locks db.SyncRoot, so requests from different connections run one at a
            ' time, where SQL Server runs them side by side.
            SyncLock db.SyncRoot
                db.RunText(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), w, False)
            End SyncLock
            w.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            WriteError(w, ex)
            w.Done(&HFD, &H2, 0, 0)
        End Try
    End Sub

    Private Sub Rpc(msg As Byte(), w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim nameLen = r.U16()
        Dim procName = If(nameLen = &HFFFF, "#" & r.U16().ToString(), r.Chars(nameLen))
        r.U16() ' option flags
        Dim params As New List(Of RpcParam)
        Try
            While Not r.AtEnd
                ' Only the first RPC of a request is run; SQL Server also runs each RPC that
                ' follows a batch separator.
                If r.Pos < msg.Length AndAlso (msg(r.Pos) = &HFF OrElse msg(r.Pos) = &H80) Then Exit While ' batched RPCs are not used
                params.Add(r.ReadParam())
            End While
            Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim status = 0
            SyncLock db.SyncRoot
                ' Of the procedure ids SqlClient may send, only sp_executesql's is handled here;
                ' others, such as #11 for sp_prepare, end in error 2812, where SQL Server runs
                ' them.
                If procName = "#10" Then ' sp_executesql, which SqlClient calls by its id
                    For Each p In params.Skip(2) : vars(ParamName(p)) = p.Value : Next
                    db.RunText(CStr(params(0).Value), vars, w, True)
                Else
                    Dim sp As StoredProc = Nothing
                    If Not db.Procs.TryGetValue(procName, sp) Then
                        Throw New SqlError(String.Format("Could not find stored procedure '{0}'.", procName), 2812, 16)
                    End If
                    For Each p In params : vars(ParamName(p)) = p.Value : Next
                    status = db.RunProc(sp, vars, w)
                End If
            End SyncLock
            w.U8(&H79) : w.I32(status)
            For k = 0 To params.Count - 1
                Dim p = params(k)
                If Not p.IsOutput Then Continue For
                Dim v As Object = Nothing
                vars.TryGetValue(ParamName(p), v)
                Dim ci = ParamColumn(p)
                w.U8(&HAC) : w.U16(k) : w.BVarChar(ParamName(p)) : w.U8(1) : w.I32(0) : w.U16(0)
                w.TypeInfo(ci)
                w.Value(ci, v)
            Next
            w.Done(&HFE, 0, 0, 0)
        Catch ex As Exception
            WriteError(w, ex)
            w.Done(&HFE, &H2, 0, 0)
        End Try
    End Sub

    Private Shared Function ParamName(p As RpcParam) As String
        Return If(p.Name.StartsWith("@"), p.Name, "@" & p.Name)
    End Function

    ''' <summary>The column type that carries an output parameter back as the client declared it.</summary>
    Private Shared Function ParamColumn(p As RpcParam) As ColumnInfo
        Dim ti = p.TypeInfo
        Dim c As New ColumnInfo With {.Name = p.Name}
        Select Case p.TypeId
            Case &H26 : c.SqlType = If(ti(1) = 8, "BIGINT", If(ti(1) = 2, "SMALLINT", If(ti(1) = 1, "TINYINT", "INT")))
            Case &H68 : c.SqlType = "BIT"
            Case &H6F : c.SqlType = "DATETIME"
            Case &H6C : c.SqlType = "DECIMAL" : c.Precision = ti(2) : c.Scale = ti(3)
            Case &HA5, &HAD
                c.SqlType = If(p.TypeId = &HAD, "BINARY", "VARBINARY") : Dim n = BitConverter.ToUInt16(ti, 1) : c.Length = If(n = &HFFFF, -1, n)
            Case Else ' &HE7 NVARCHAR
                c.SqlType = "NVARCHAR" : Dim n = BitConverter.ToUInt16(ti, 1)
                c.Length = If(n = &HFFFF, -1, Math.Max(n \ 2, 1))
        End Select
        Return c
    End Function

    Private Shared Sub WriteError(w As TdsWriter, ex As Exception)
        Dim se = TryCast(ex, SqlError)
        If se Is Nothing Then se = New SqlError(ex.GetType().Name & ": " & ex.Message)
        ' State and line are always 1 here, where SQL Server reports the error's own state and
        ' line.
        w.Message(&HAA, se.Number, 1, se.Severity, se.Message, se.ProcName, 1)
    End Sub

#End Region
End Class

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

''' <summary>
''' Runs the built service under mono-service, as the README does, against a folder and an
''' HttpListener of the test's own.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own temporary tree, and
    ''' Dispose deletes all of it.
    ''' </summary>
    Private ReadOnly _Dir As String = Path.Combine(Path.GetTempPath(), "GETDFSvcTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Bin As String = Path.Combine(_Dir, "bin")
    Private ReadOnly _Bas As String = Path.Combine(_Dir, "bas")
    Private ReadOnly _Recv As String = Path.Combine(_Dir, "recv")
    Private ReadOnly _Log As String = Path.Combine(_Dir, "log")
    Private ReadOnly _Lock As String = Path.Combine(_Dir, "svc.lock")
    Private ReadOnly _Port As Integer
    ' Hours that the service's clock is set ahead of UTC, so that its local time is in the afternoon.
    Private ReadOnly _Offset As Integer = (18 - DateTime.UtcNow.Hour + 36) Mod 24 - 12
    Private _Listener As HttpListener

    Public Sub New()
        ' Binding port 0 makes the OS pick a free loopback port; the probe is stopped at once so
        ' that the HttpListener and the Srv URL in Cfg.xml can both use that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        _Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Directory.CreateDirectory(_Bin)
        Directory.CreateDirectory(Path.Combine(_Bas, "Salida"))
        Directory.CreateDirectory(_Recv)
        ' Copies everything from the test output folder, the service exe included, so the service
        ' runs from _Bin with Cfg.xml beside it.
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(f, Path.Combine(_Bin, Path.GetFileName(f)))
        Next
        ' FldrBas points the service at _Bas, whose Salida folder is created above; BD="TST"
        ' matches the "TST_Env_" prefix that the tests parse from zip names.
        File.WriteAllText(Path.Combine(_Bin, "Cfg.xml"), String.Format(
            "<Cfgs><Cfg FldrBas=""{0}"" BD=""TST"" Srv=""http://127.0.0.1:{1}/"" /></Cfgs>", _Bas, _Port))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The lock file holds the service's pid while it runs; waiting for it to go away keeps the
        ' directory delete from racing a live service.
        If File.Exists(_Lock) Then
            Signal("TERM")
            WaitFor(Function() Not File.Exists(_Lock))
        End If
        ' Closing the listener makes the blocked GetContext throw, which ends the loop thread
        ' through its Catch clauses.
        If _Listener IsNot Nothing Then _Listener.Close()
        Directory.Delete(_Dir, True)
    End Sub

    Private Sub StartService()
        ' --no-daemon keeps mono-service in the foreground, and -l names the lock file that Signal
        ' reads the pid from.
        Dim psi As New ProcessStartInfo("mono-service", String.Format("--no-daemon -l:{0} {1}", _Lock, Path.Combine(_Bin, "GETDFSvcTrnsp.exe")))
        psi.UseShellExecute = False
        ' With the local event log type, the service's log entries land as files under _Log, which
        ' LogText reads back.
        psi.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & _Log
        ' Etc/GMT zones have inverted signs, so the offset is negated: _Offset = 8 gives
        ' "Etc/GMT-8", which is UTC+8, and 0 gives "Etc/GMT+0".
        psi.EnvironmentVariables("TZ") = String.Format("Etc/GMT{0:+0;-0;+0}", -_Offset)
        Process.Start(psi)
        WaitFor(Function() LogText().Contains("TDF Servicio Iniciado"))
    End Sub

    ''' <summary>
    ''' Saves each file posted to Handler.ashx under its own name in _Recv, and answers after
    ''' delayMs.
    ''' </summary>
    Private Sub StartListener(Optional ByVal delayMs As Integer = 0)
        _Listener = New HttpListener()
        _Listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", _Port))
        _Listener.Start()
        Dim loopThread As New Thread(
            Sub()
                Try
                    While True
                        Dim ctx = _Listener.GetContext()
                        Dim body As Byte()
                        Using ms As New MemoryStream()
                            ctx.Request.InputStream.CopyTo(ms)
                            body = ms.ToArray()
                        End Using
                        ' ISO-8859-1 maps each byte to one char, so the string indexes below are
                        ' also byte offsets into body for Array.Copy.
                        Dim text = Encoding.GetEncoding("iso-8859-1").GetString(body)
                        Dim boundary = vbCrLf & "--" & ctx.Request.ContentType.Split({"boundary="}, StringSplitOptions.None)(1)
                        ' Adds 10, the length of filename=", so nameAt points at the first
                        ' character of the file name.
                        Dim nameAt = text.IndexOf("filename=""") + 10
                        Dim name = text.Substring(nameAt, text.IndexOf(""""c, nameAt) - nameAt)
                        ' Adds 4 to skip the blank CRLF CRLF line that ends the part headers.
                        Dim dataAt = text.IndexOf(vbCrLf & vbCrLf, nameAt) + 4
                        ' A VB array bound is the last index, hence the -1: dataAt = 100 with the
                        ' boundary at 150 gives New Byte(49), the 50 bytes from 100 to 149.
                        Dim data = New Byte(text.IndexOf(boundary, dataAt) - dataAt - 1) {}
                        Array.Copy(body, dataAt, data, 0, data.Length)
                        ' Every request is read and answered, but only posts to /Handler.ashx are
                        ' saved.
                        If ctx.Request.Url.AbsolutePath = "/Handler.ashx" Then
                            File.WriteAllBytes(Path.Combine(_Recv, Path.GetFileName(name)), data)
                        End If
                        ' Holding the response open keeps the service's upload in progress for
                        ' delayMs.
                        Thread.Sleep(delayMs)
                        ctx.Response.Close()
                    End While
                Catch ex As HttpListenerException
                Catch ex As ObjectDisposedException
                End Try
            End Sub)
        ' A background thread does not keep the test process alive after the run.
        loopThread.IsBackground = True
        loopThread.Start()
    End Sub

    Private Sub Signal(ByVal sig As String)
        ' The tests send TERM to stop the service, USR1 to pause it and USR2 to continue it.
        Process.Start("kill", String.Format("-{0} {1}", sig, File.ReadAllText(_Lock).Trim())).WaitForExit()
    End Sub

    Private Function LogText() As String
        Dim dirLog = Path.Combine(_Log, "GE_TDF_Svc_TrnspLog")
        If Not Directory.Exists(dirLog) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(dirLog).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' Polls every 200 ms and fails the test through Assert once the limit passes; the default
    ''' limit is 40 s.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 40)
        Dim limit = DateTime.Now.AddSeconds(seconds)
        While Not cond()
            Assert.True(DateTime.Now < limit, "timed out")
            Thread.Sleep(200)
        End While
    End Sub

    Private Function Files(ByVal fldr As String) As String()
        Return Directory.GetFiles(Path.Combine(_Bas, fldr)).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Private Function Received() As String()
        ' Zip names share a prefix followed by a yyyyMMdd_HHmmss stamp, so sorting puts earlier
        ' batches first.
        Return Directory.GetFiles(_Recv).OrderBy(Function(f) f).ToArray()
    End Function

    Private Shared Function Entries(ByVal zip As String) As String()
        Using zf As New ZipFile(zip)
            Return zf.Cast(Of ZipEntry)().Select(Function(e) e.Name).OrderBy(Function(n) n).ToArray()
        End Using
    End Function

    Private Function Count(ByVal msg As String) As Integer
        ' Splitting on msg gives one more piece than there are matches: "xAyA" split on "A" gives
        ' three pieces, so the count is 2.
        Return LogText().Split({msg}, StringSplitOptions.None).Length - 1
    End Function

    Private Sub Write(ByVal ParamArray names() As String)
        For Each n In names
            ' Each file's content is its own name, so no file is empty.
            File.WriteAllText(Path.Combine(_Bas, "Salida", n), n)
        Next
    End Sub

    <Fact>
    Public Sub Start_sends_the_files_waiting_in_Salida_and_stop_is_logged()
        Write("pre.txt")
        ' The 15 s delay keeps the first upload running while q.txt and r.txt are written.
        StartListener(15000)
        StartService()

        ' q.txt arrives later than the 5 s wait but while the start's upload still runs, so it
        ' waits for the next batch.
        WaitFor(Function() LogText().Contains("Intentado enviar"))
        ' Sleeps past the service's 5 s wait, so q.txt comes in after the first batch was taken.
        Thread.Sleep(6000)
        Write("q.txt")
        WaitFor(Function() LogText().Contains("Fin Envio"))
        Write("r.txt")
        ' Two zips in BAK mean the start-up batch and the q/r batch were both sent.
        WaitFor(Function() Files("BAK").Length = 2)
        Assert.Equal({"pre.txt"}, Entries(Received()(0)))
        Assert.Equal({"q.txt", "r.txt"}, Entries(Received()(1)))
        Assert.Empty(Files("ZTmp"))
        Signal("TERM")
        WaitFor(Function() LogText().Contains("TDF Servicio Detenido"))
    End Sub

    <Fact>
    Public Sub A_batch_of_txt_files_is_zipped_posted_and_kept_in_BAK()
        StartListener()
        StartService()
        WaitFor(Function() LogText().Contains("Nada que enviar"))

        Write("a.txt", "b.txt", "c.dat")
        ' Only .txt files are batched, so c.dat stays in Salida.
        WaitFor(Function() Files("BAK").Length = 1)

        Dim zip = Received().Single()
        Assert.Equal({"a.txt", "b.txt"}, Entries(zip))
        Assert.Equal(Path.GetFileName(zip), Files("BAK").Single())
        ' The name holds the service's send time in its shifted local time, after the "TST_Env_"
        ' prefix.
        Dim sent = DateTime.ParseExact(Path.GetFileNameWithoutExtension(zip).Substring("TST_Env_".Length), "yyyyMMdd_HHmmss", Nothing)
        ' The stamp must fall within the last two minutes of the clock the service sees, which is
        ' UTC plus _Offset.
        Assert.InRange(sent, DateTime.UtcNow.AddHours(_Offset).AddMinutes(-2), DateTime.UtcNow.AddHours(_Offset))
        Assert.Empty(Files("ZTmp"))
        Assert.Equal({"c.dat"}, Files("Salida"))

        ' A .txt removed during the 5 s wait leaves nothing to send; monitoring goes on.
        Write("t.txt")
        ' The second "Apagando monitoreo" shows that the wait for t.txt's batch has begun, so the
        ' delete falls inside it.
        WaitFor(Function() Count("Apagando monitoreo") = 2)
        File.Delete(Path.Combine(_Bas, "Salida", "t.txt"))
        WaitFor(Function() Count("Nada que enviar") = 2)
        Write("d.txt")
        ' A later batch is still sent, which shows that monitoring resumed after the empty batch.
        WaitFor(Function() Files("BAK").Length = 2)
    End Sub

    <Fact>
    Public Sub A_failed_upload_keeps_the_sources_in_ZTmp_for_the_next_batch()
        ' No listener runs yet, so the upload fails.
        StartService()
        WaitFor(Function() LogText().Contains("Nada que enviar"))

        Write("f.txt")
        WaitFor(Function() LogText().Contains("Fin Envio"))
        ' The upload's completion handler logs even when the upload fails.
        Assert.Contains("WebClt_UploadFileCompleted", LogText())
        Assert.Equal({"f.txt"}, Files("ZTmp"))
        Assert.Empty(Files("BAK"))

        StartListener()
        ' The new f.txt waits in Salida until the f.txt left in ZTmp is sent.
        Write("f.txt", "g.txt")
        ' The f.txt already in ZTmp goes out with g.txt, and the new f.txt of the same name is
        ' held back.
        WaitFor(Function() Files("BAK").Length = 1)
        Assert.Equal({"f.txt", "g.txt"}, Entries(Received().Single()))
        Assert.Equal({"f.txt"}, Files("Salida"))
        Write("h.txt")
        WaitFor(Function() Files("BAK").Length = 2)
        ' The held f.txt goes out with the next batch, together with h.txt.
        Assert.Equal({"f.txt", "h.txt"}, Entries(Received()(1)))
        Assert.Empty(Files("ZTmp"))
    End Sub

    <Fact>
    Public Sub Pause_holds_new_files_and_continue_sends_them()
        StartListener()
        StartService()
        WaitFor(Function() LogText().Contains("Nada que enviar"))

        ' USR1 pauses the service; the log line confirms the pause before the file is written.
        Signal("USR1")
        WaitFor(Function() LogText().Contains("TDF Servicio Pausa"))
        Write("p.txt")
        ' Longer than the service's 5 s wait before a batch.
        Thread.Sleep(6000)
        ' A running service would have taken p.txt by now, so it still being in Salida shows the
        ' pause holds it.
        Assert.Equal({"p.txt"}, Files("Salida"))

        ' USR2 continues the service, and the held file is then sent.
        Signal("USR2")
        WaitFor(Function() Files("BAK").Length = 1)
        Assert.Equal({"p.txt"}, Entries(Received().Single()))
    End Sub
End Class

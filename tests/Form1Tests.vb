' Drives Form1, the updater form, against a local HTTP server that the shared field Site starts
' once and that serves the "site" folder under the test program's folder. Each test first writes
' files under that folder: the installed and served liveupdate.xml revisions, a zip package, and
' the proxy settings file that points Form1 at the server. It then calls Form1 members, the
' non-public ones by name through Run. All tests share these files and a fixed port, so parallel
' runs are turned off. The tests call DownloadUpdatexml, then compareXML, which fills List_status,
' then loadData; CreateBackup comes before movefile or RollBack.
Imports System.IO
Imports System.Reflection
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Form1Tests

    ' The update site stand-in, reached through Settings\proxySetting.xml and http_proxy (127.0.0.1:8090).
    Private Shared ReadOnly Site As Net.HttpListener = UpdateSite.UpdateSite.Serve(Place("site"), 8090)
    ''' <summary>
    ''' The server answers a request for /LiveUpdate/WXBRL/name from this folder, and LayOut writes
    ''' the served revision and package here.
    ''' </summary>
    Private Shared ReadOnly SiteFolder As String = Place("site\LiveUpdate\WXBRL")

    ''' <summary>
    ''' Maps a backslash-separated relative name to a path under the startup folder, swapping in the
    ''' platform separator so the same names work everywhere.
    ''' </summary>
    Private Shared Function Place(ByVal name As String) As String
        Return Path.Combine(Application.StartupPath, name.Replace("\", Path.DirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' Writes a liveupdate.xml holding only the two revision numbers; for example, Revision(f, 2,
    ''' 0) gives maxrevisionno 2 and minrevisionno 0.
    ''' </summary>
    Private Shared Sub Revision(ByVal file As String, ByVal max As Integer, ByVal min As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, "<liveupdate><maxrevisionno>" & max & "</maxrevisionno><minrevisionno>" & min & "</minrevisionno></liveupdate>")
    End Sub

    ''' <summary>
    ''' Each entry holds the UTF-8 text "new " plus its own name, so an unpacked file can be
    ''' recognised by its content; entry names are kept as given, parent-relative parts included.
    ''' </summary>
    Private Shared Sub Zip(ByVal file As String, ParamArray entries As String())
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using zipStream As New ZipOutputStream(IO.File.Create(file))
            For Each entry As String In entries
                zipStream.PutNextEntry(New ZipEntry(entry))
                Dim data As Byte() = Text.Encoding.UTF8.GetBytes("new " & entry)
                zipStream.Write(data, 0, data.Length)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Invokes a parameterless instance method of Form1 by name, public or not, and returns its
    ''' result boxed as Object.
    ''' </summary>
    Private Shared Function Run(ByVal form As Form1, ByVal method As String) As Object
        Return GetType(Form1).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(form, Nothing)
    End Function

    ' Lays out the installed revision 1.0, the site's revision and its package, and the proxy file.
    Private Shared Sub LayOut(ByVal max As Integer, ByVal min As Integer)
        ' The installed revision is max 1, min 0, and every site revision is compared against it.
        Revision(Place("Config\liveupdate.xml"), 1, 0)
        Revision(Path.Combine(SiteFolder, "liveupdate.xml"), max, min)
        Zip(Path.Combine(SiteFolder, "WXBRL.zip"), "WebControl.dll")
        Directory.CreateDirectory(Place("Settings"))
        IO.File.WriteAllText(Place("Settings\proxySetting.xml"), "<root><name>127.0.0.1</name><port>8090</port></root>")
    End Sub

    <Fact>
    Public Sub StartFetchesTheSiteUpdateXml()
        LayOut(1, 0)
        ' The started program leaves the fetched site revision here, so deleting it first makes
        ' its appearance proof of this run's fetch.
        Dim fetched As String = Place("WXBRLTemp\liveupdate.xml")
        If IO.File.Exists(fetched) Then IO.File.Delete(fetched)
        Dim xlu As Process = Process.Start(Place("XLU.exe"))
        Try
            Dim waited As Integer = 0
            ' Polls every 200 ms and gives up after just over 60 seconds; the assertion then
            ' reports whether the file arrived.
            Do Until IO.File.Exists(fetched) OrElse waited > 60000
                Threading.Thread.Sleep(200)
                waited += 200
            Loop
            Assert.True(IO.File.Exists(fetched))
        Finally
            ' Killed in every case, so no process is left holding the files that later tests
            ' rewrite.
            xlu.Kill()
            xlu.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub CheckListsOnlyANewerRevision()
        ' Checked against the installed 1.0: {2,0} and {1,1} count as newer because max is above 1
        ' or min is above 0, while {1,0} is equal.
        For Each site As Integer() In {New Integer() {2, 0}, New Integer() {1, 1}, New Integer() {1, 0}}
            LayOut(site(0), site(1))
            Using form As New Form1()
                Run(form, "DownloadUpdatexml")
                Dim newer As Boolean = site(0) > 1 OrElse site(1) > 0
                ' compareXML's result and the list must agree, with one row only when the site
                ' revision is newer.
                Assert.Equal(newer, CBool(Run(form, "compareXML")))
                Assert.Equal(If(newer, 1, 0), form.List_status.Items.Count)
                If newer Then Assert.Equal("WXBRL Update", form.List_status.Items(0).Text)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ProxySettingIsReadOrEmptyWhenAbsent()
        LayOut(1, 0)
        Using form As New Form1()
            Dim name As String = Nothing
            Dim port As Integer = -1
            ' Fills name and port by reference from Settings\proxySetting.xml under the given
            ' folder.
            form.getproxySetting(Application.StartupPath, name, port)
            Assert.Equal("127.0.0.1", name)
            Assert.Equal(8090, port)
            IO.File.Delete(Place("Settings\proxySetting.xml"))
            ' With the file gone, both values are reset to an empty name and port 0 rather than
            ' kept from the previous call.
            form.getproxySetting(Application.StartupPath, name, port)
            Assert.Equal("", name)
            Assert.Equal(0, port)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadFetchesThePackageAndChecksTheRow()
        LayOut(2, 0)
        Using form As New Form1()
            ' Reading Handle forces the form's window handle to be created before loadData runs.
            Dim handle As IntPtr = form.Handle
            Run(form, "DownloadUpdatexml")
            Assert.True(CBool(Run(form, "compareXML")))
            form.loadData()
            ' The package saved into WXBRLTemp must match the served one byte for byte.
            Assert.Equal(IO.File.ReadAllBytes(Path.Combine(SiteFolder, "WXBRL.zip")), IO.File.ReadAllBytes(Place("WXBRLTemp\WXBRL.zip")))
            Assert.True(form.List_status.Items(0).Checked)
            Assert.Equal("Live Update Complete !", form.lblInfo.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadBrokenOffFailsWithoutCheckingTheRow()
        LayOut(2, 0)
        ' DownloadUpdatexml is not called here, so the fetched revision is written directly, and
        ' the proxy is moved to the listener on 8091.
        Revision(Place("WXBRLTemp\liveupdate.xml"), 2, 0)
        IO.File.WriteAllText(Place("Settings\proxySetting.xml"), "<root><name>127.0.0.1</name><port>8091</port></root>")
        ' A site whose connection breaks off after the first bytes of the package.
        Dim broken As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 8091)
        broken.Start()
        ' Accepts a single connection, reads up to 4096 bytes of the request, and sends a chunked
        ' 200 with one two-byte chunk but no closing chunk; disposing the client then cuts the
        ' connection.
        broken.BeginAcceptTcpClient(Sub(ar)
                                        Using client As Net.Sockets.TcpClient = broken.EndAcceptTcpClient(ar)
                                            Dim stream As Net.Sockets.NetworkStream = client.GetStream()
                                            stream.Read(New Byte(4095) {}, 0, 4096)
                                            Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf & "2" & vbCrLf & "PK" & vbCrLf)
                                            stream.Write(head, 0, head.Length)
                                        End Using
                                    End Sub, Nothing)
        Dim failed As Exception = Nothing
        Dim checked As Boolean = True
        ' On its own thread, so that a download that never ends fails the test.
        Dim worker As New Threading.Thread(Sub()
                                               Using form As New Form1()
                                                   Dim handle As IntPtr = form.Handle
                                                   Run(form, "compareXML")
                                                   ' Holds whatever loadData throws, or Nothing if it
                                                   ' returns normally.
                                                   failed = Record.Exception(Sub() form.loadData())
                                                   checked = form.List_status.Items(0).Checked
                                               End Using
                                           End Sub)
        worker.IsBackground = True
        worker.Start()
        ' Waits up to 60 seconds, and stops the listener whether or not the download ended.
        Dim ended As Boolean = worker.Join(60000)
        broken.Stop()
        Assert.True(ended)
        Assert.NotNull(failed)
        Assert.False(checked)
    End Sub

    ' Lays out an installed WebControl.dll and a downloaded update whose package holds a new one.
    Private Shared Sub LayOutDownloadedUpdate()
        Revision(Place("Config\liveupdate.xml"), 1, 0)
        IO.File.WriteAllText(Place("WebControl.dll"), "old")
        If Directory.Exists(Place("WXBRLTemp")) Then Directory.Delete(Place("WXBRLTemp"), True)
        Revision(Place("WXBRLTemp\liveupdate.xml"), 2, 0)
        ' The second entry's name leads out of the extraction folder; the test asserts that
        ' nothing is written to the folder above the program folder.
        Zip(Place("WXBRLTemp\WXBRL.zip"), "WebControl.dll", "..\outside.txt")
    End Sub

    <Fact>
    Public Sub ApplyBacksUpAndUnpacksInsideTheProgramFolder()
        LayOutDownloadedUpdate()
        Using form As New Form1()
            ' The backup must be taken before movefile so that WXBRLAppBackup still holds the old
            ' WebControl.dll and revision 1.
            Run(form, "CreateBackup")
            Run(form, "movefile")
        End Using
        Assert.Equal("new WebControl.dll", IO.File.ReadAllText(Place("WebControl.dll")))
        Assert.Contains("<maxrevisionno>2<", IO.File.ReadAllText(Place("Config\liveupdate.xml")))
        Assert.Equal("old", IO.File.ReadAllText(Place("WXBRLAppBackup\WebControl.dll")))
        Assert.Contains("<maxrevisionno>1<", IO.File.ReadAllText(Place("WXBRLAppBackup\liveupdate.xml")))
        Assert.False(IO.File.Exists(Path.Combine(Directory.GetParent(Application.StartupPath).FullName, "outside.txt")))
    End Sub

    <Fact>
    Public Sub RollBackRestoresTheBackup()
        LayOutDownloadedUpdate()
        Using form As New Form1()
            Run(form, "CreateBackup")
            ' Changes the installed file after the backup, so RollBack must bring back "old" from
            ' WXBRLAppBackup.
            IO.File.WriteAllText(Place("WebControl.dll"), "broken")
            Run(form, "RollBack")
        End Using
        Assert.Equal("old", IO.File.ReadAllText(Place("WebControl.dll")))
    End Sub

End Class

' Checks for, downloads and installs an update of the WXBRL application, then restarts it. On
' load, a background worker downloads the server's liveupdate.xml into a freshly emptied WXBRLTemp
' folder; on completion, compareXML weighs its revision pair against the installed Config copy.
' When the server is newer, loadData starts an asynchronous download of WXBRL.zip and pumps UI
' events until the read callbacks set received. If the user agrees, the form closes running WXBRL
' processes, backs up files, copies or unzips everything from WXBRLTemp into the startup folder,
' launches AppUp.exe and ends. The download methods share the stream, file, client, buffer, byte
' count, error and received fields, so only one download may run at a time.
Imports System.IO
Imports System.Net
Imports System.Xml
Imports ICSharpCode.SharpZipLib.Zip

Public Class Form1


    ''' <summary>
    ''' Shared loop counter; loadData uses it as its For variable.
    ''' </summary>
    Dim i As Int32 = 0
    Dim taketime As Integer
#Region "Declaration"
    Private _oStream As Stream
    Private _oFile As FileStream
    Private _iTotalBytes As Int32
    Private _oWebClient As WebClient
    Private _oError As Exception
    ''' <summary>
    ''' Upper bound 8191 gives an 8192-byte buffer, reused by every chained BeginRead, so each chunk
    ''' must be written out before the next read starts.
    ''' </summary>
    Private _DataBuffer(8191) As Byte
    ''' <summary>
    ''' Starts True; loadData sets it False before a download, and AsynDownload sets it True again
    ''' on end of stream or error, which releases the wait loop in loadData.
    ''' </summary>
    Private received As Boolean = True
    Dim glb_RevisionNo As Integer = 0
    Dim glb_TokenNo As Integer = 0
    Dim RevisionS As Integer = 0
    Dim TokenS As Integer = 0
    Dim RevisionC As Integer = 0
    Dim TokenC As Integer = 0
    Dim boolclient As Boolean = False
    Dim boolControlar As Boolean = False
    Dim boolbll As Boolean = False
    Dim booldalc As Boolean = False
    Dim boolentity As Boolean = False
    Dim boolWebControlCS As Boolean = False
    Dim boolWebControlVB As Boolean = False
    Dim boolServer As Boolean = False
    Dim boolupdatedatabase As Boolean = False
    Dim boolLiveUpdate As Boolean = False
    Dim boolDocument As Boolean = False

    Dim IsClosed As Boolean = False
    Dim IsMove As Boolean = False
    ''' <summary>
    ''' Matches DisplayBar's signature, so the read callback can marshal progress onto the UI thread
    ''' through Me.Invoke.
    ''' </summary>
    Private Delegate Sub BarInvoker(ByVal KbCount As Integer)

    Dim DownLoadPath As String = "http://updates.example/LiveUpdate/WXBRL/"

    ''' <summary>
    ''' Same folder that DownloadUpdatexml recreates, so the zip lands beside liveupdate.xml and
    ''' movefile later unpacks it.
    ''' </summary>
    Dim DestiPath As String = System.Windows.Forms.Application.StartupPath & "\WXBRLTemp\"

    Dim TopItem As ListViewItem

#End Region


    ''' <summary>
    ''' Any exception, such as a missing node or bad XML, is swallowed and leaves name and port as
    ''' the caller passed them; both callers pass "" and 0, which means no proxy.
    ''' </summary>
    Public Sub getproxySetting(ByVal path As String, ByRef name As String, ByRef port As Integer)
        Dim strPath As String
        strPath = path & "\Settings\proxySetting.xml"

        Try
            If File.Exists(strPath) Then

                Dim objDoc As New XmlDocument
                objDoc.Load(strPath)
                name = objDoc.SelectSingleNode("root/name").InnerXml
                ' Val reads the leading number and gives 0 for non-numeric text, so "8080" gives
                ' 8080 and "abc" gives 0, which disables the proxy.
                port = CInt(Val(objDoc.SelectSingleNode("root/port").InnerXml))
            Else
                name = ""
                port = 0

            End If
        Catch ex As System.Exception

        End Try

    End Sub

    Private Sub Download(ByVal sUrl As String, ByVal sFilePath As String)

        _oWebClient = New WebClient()

        Dim proxyName As String = ""
        Dim proxyPort As Integer = 0

        getproxySetting(System.Windows.Forms.Application.StartupPath, proxyName, proxyPort)


        ' A proxy is set only when both a host name and a positive port were found; otherwise
        ' WebClient's default proxy handling applies.
        If proxyName.Length > 0 And proxyPort > 0 Then
            Dim proxy As New System.Net.WebProxy("http://" & proxyName & ":" & proxyPort)
            proxy.Credentials = CredentialCache.DefaultCredentials
            _oWebClient.Proxy = proxy
        End If

        ' OpenRead blocks until the response stream is available; only the body reads that follow
        ' are asynchronous.
        _oStream = _oWebClient.OpenRead(sUrl)
        _oFile = New FileStream(sFilePath, FileMode.Create)
        ' Starts the read chain: each completed read calls AsynDownload, which writes the chunk
        ' and issues the next read until zero bytes come back.
        _oStream.BeginRead(_DataBuffer, 0, _DataBuffer.Length, New AsyncCallback(AddressOf AsynDownload), Nothing)

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, not the UI thread, so it touches controls only through
    ''' Me.Invoke.
    ''' </summary>
    Private Sub AsynDownload(ByVal ar As IAsyncResult)
        Try
            Dim iRead As Int32 = _oStream.EndRead(ar)

            ' A read of zero bytes means the stream is exhausted, so all three objects are
            ' released and the waiting loop in loadData is freed.
            If (iRead < 1) Then

                _oStream.Close()
                _oFile.Close()
                _oWebClient.Dispose()
                received = True
                Exit Sub

            End If

            _iTotalBytes = _iTotalBytes + iRead

            _oFile.Write(_DataBuffer, 0, iRead)

            ' Invoke blocks this thread until DisplayBar has run; the UI thread can service it
            ' because loadData keeps calling Application.DoEvents.
            Me.Invoke(New BarInvoker(AddressOf DisplayBar), _iTotalBytes)

            _oStream.BeginRead(_DataBuffer, 0, _DataBuffer.Length, New AsyncCallback(AddressOf AsynDownload), Nothing)


        Catch ex As Exception
            ' Stored rather than thrown, since nothing would catch it on this thread; loadData
            ' rethrows it once received is True.
            _oError = ex
            Try
                _oStream.Close()
                _oWebClient.Dispose()
                _oFile.Close()
            Catch exClose As Exception

            End Try
            received = True
        End Try


    End Sub

    Private Sub DisplayBar(ByVal byteCount As Int32)


        ' Both sides are whole kilobytes, so a 512000-byte file gives Maximum 500 and a count of
        ' 8192 bytes shows 8; the bar moves only while the count is below Maximum, which keeps
        ' Value inside the bar's range.
        If ProgressBar1.Maximum > (byteCount \ 1024) Then

            ProgressBar1.Value = byteCount \ 1024
            Me.Refresh()

            Me.Text = "WXBRL LiveUpdate 1.0 ( " & ProgressBar1.Value & " Of " & ProgressBar1.Maximum & " KB Downloaded)"


        End If

    End Sub

    Private Sub unpack(ByVal tempFile As String, ByVal InstallDir As String)
        ' Any failing statement is skipped and execution goes on with the next one, so a bad entry
        ' does not stop the remaining entries from being written.
        On Error Resume Next
        Dim BuffSize As Integer = 2048
        ' Declared with upper bound 2048, so the array holds 2049 bytes; each Read asks for at
        ' most 2048.
        Dim buff(BuffSize) As Byte
        Dim ByteRead As Integer
        Dim oFileStream As System.IO.FileStream
        Dim oZipStream As System.IO.Stream
        Dim zf As ZipEntry
        Dim oZipFile As ZipFile = New ZipFile(tempFile)
        For Each zf In oZipFile
            ' Entries whose resolved path falls outside the install folder come back as Nothing
            ' and are skipped.
            Dim targetPath As String = GetEntryPath(InstallDir, zf.Name)
            If targetPath Is Nothing Then Continue For
            oZipStream = oZipFile.GetInputStream(zf)
            oFileStream = File.Create(targetPath)
            Do
                ByteRead = oZipStream.Read(buff, 0, BuffSize)
                If ByteRead > 0 Then
                    oFileStream.Write(buff, 0, ByteRead)
                Else : Exit Do
                End If
            Loop
            oFileStream.Close()
        Next
        zf = Nothing
        oZipStream = Nothing
        oFileStream = Nothing
        oZipFile.Close()
        oZipFile = Nothing
    End Sub

    ''' <summary>
    ''' Both paths are normalised by GetFullPath before the prefix test: with baseDir "C:\App",
    ''' entry "bin\a.dll" gives "C:\App\bin\a.dll", which starts with "C:\App\" and is returned,
    ''' while "..\a.dll" resolves to "C:\a.dll" and gives Nothing.
    ''' </summary>
    Private Function GetEntryPath(ByVal baseDir As String, ByVal entryName As String) As String
        Try
            ' The trailing separator is trimmed and then added back once, so "C:\App" and
            ' "C:\App\" both give "C:\App\", and a sibling such as "C:\App2\x" does not pass the
            ' prefix test.
            Dim basePath As String = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(baseDir & "\" & entryName)
            If fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                Return fullPath
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs on the background worker thread; the synchronous DownloadFile blocks only that thread.
    ''' </summary>
    Private Sub DownloadUpdatexml()

        Dim sFilePath As String
        Dim sUrl As String
        Dim direc As DirectoryInfo
        Try
            sUrl = "http://updates.example/LiveUpdate/WXBRL/liveupdate.xml"

            Try
                ' Deleting and recreating the folder clears files left by an earlier run, since
                ' movefile processes every file found there.
                If System.IO.Directory.Exists(System.Windows.Forms.Application.StartupPath & "\WXBRLTemp") Then
                    Try
                        direc = New DirectoryInfo(System.Windows.Forms.Application.StartupPath & "\WXBRLTemp")
                        direc.Delete(True)
                        System.IO.Directory.CreateDirectory(System.Windows.Forms.Application.StartupPath & "\WXBRLTemp")
                        System.IO.File.SetAttributes(System.Windows.Forms.Application.StartupPath & "\WXBRLTemp", System.IO.FileAttributes.Normal)
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        System.IO.Directory.CreateDirectory(System.Windows.Forms.Application.StartupPath & "\WXBRLTemp")
                        System.IO.File.SetAttributes(System.Windows.Forms.Application.StartupPath & "\WXBRLTemp", System.IO.FileAttributes.Normal)
                    Catch ex As Exception

                    End Try

                End If

            Catch ex As Exception

            End Try
            sFilePath = (System.Windows.Forms.Application.StartupPath & "\WXBRLTemp\liveupdate.xml")
            _oWebClient = New WebClient()

            Dim proxyName As String = ""
            Dim proxyPort As Integer = 0

            getproxySetting(System.Windows.Forms.Application.StartupPath, proxyName, proxyPort)


            If proxyName.Length > 0 And proxyPort > 0 Then
                Dim proxy As New System.Net.WebProxy("http://" & proxyName & ":" & proxyPort)
                proxy.Credentials = CredentialCache.DefaultCredentials
                _oWebClient.Proxy = proxy
            End If

            _oWebClient.DownloadFile(sUrl, sFilePath)
        Catch ex As Exception
            MsgBox(ex.Message())
            ' Starts the installed application and ends this process, so no update check follows a
            ' failed download.
            CloseAndRunApp()
        End Try

    End Sub

    ''' <summary>
    ''' The first request is used only to read the file size for the progress bar; the actual
    ''' transfer is a second request made by Download.
    ''' </summary>
    Public Sub downloadClient()

        Dim urltoDownload As String = DownLoadPath & "WXBRL.zip"
        Dim localFilename As String = DestiPath & "WXBRL.zip"
        Dim myrequest As System.Net.HttpWebRequest
        Dim myresponse As System.Net.HttpWebResponse
        Try

            myrequest = CType(System.Net.WebRequest.Create(urltoDownload), System.Net.HttpWebRequest)
            myresponse = CType(myrequest.GetResponse(), System.Net.HttpWebResponse)
            myresponse.Close()


        Catch ex As Exception
            MsgBox(ex.Message())
            ' Rethrows so that myresponse is never read when the request failed; loadData's
            ' handler then resets the progress bar.
            Throw
        End Try

        Dim iFileSize As Long = myresponse.ContentLength
        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 0

        ' Integer division to kilobytes, matching the units DisplayBar uses; a size below 1024
        ' bytes gives Maximum 0, so the bar never moves.
        ProgressBar1.Maximum = CInt(iFileSize \ 1024)
        Download(urltoDownload, localFilename)


    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' The text must match exactly the string loadData sets at the end, or the confirmation
        ' prompt is shown even after a finished update.
        If (lblInfo.Text <> "Live Update Complete !") Then
            Dim result As DialogResult
            result = MessageBox.Show("Are you sure , Application will not be updated?", "Web-e-XBRL", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
            If result = DialogResult.Yes Then
                If (System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\WXBRLTemp\liveupdate.xml")) Then
                    System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "\WXBRLTemp\liveupdate.xml")
                End If
                End
            Else
                ' Cancelling the close keeps the form and any update in progress running.
                e.Cancel = True
            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns False when either file cannot be loaded; a missing node or non-numeric text throws
    ''' instead, and the RunWorkerCompleted handler turns that into CloseAndRunApp.
    ''' </summary>
    Private Function compareXML() As Boolean
        Dim Strconfigxml As String = (System.Windows.Forms.Application.StartupPath & "\Config\liveupdate.xml")
        Dim Strservxml As String = (System.Windows.Forms.Application.StartupPath & "\WXBRLTemp\liveupdate.xml")
        Dim xmldocServer As New XmlDocument
        Dim xmlconfig As New XmlDocument
        Dim nodelist As XmlNodeList
        Try
            xmldocServer.Load(Strservxml)
        Catch ex As Exception
            Return False
        End Try
        Try
            xmlconfig.Load(Strconfigxml)
        Catch ex As Exception
            Return False
        End Try

        nodelist = xmldocServer.GetElementsByTagName("maxrevisionno")
        RevisionS = Int32.Parse(nodelist.Item(0).InnerText)
        nodelist = xmldocServer.GetElementsByTagName("minrevisionno")
        TokenS = Int32.Parse(nodelist.Item(0).InnerText)

        nodelist = xmlconfig.GetElementsByTagName("maxrevisionno")
        RevisionC = Int32.Parse(nodelist.Item(0).InnerText)
        nodelist = xmlconfig.GetElementsByTagName("minrevisionno")
        TokenC = Int32.Parse(nodelist.Item(0).InnerText)

        glb_RevisionNo = RevisionC
        glb_TokenNo = TokenC


        ' Compares max revisions first and min revisions only on a tie: installed 3/7 against
        ' server 3/9 needs an update, while installed 4/1 against server 3/9 does not.
        If (RevisionC < RevisionS) Or ((RevisionC = RevisionS) And (TokenC < TokenS)) Then
            boolclient = True
            List_status.Items.Add("WXBRL Update")

            Me.Refresh()
            Application.DoEvents()
            List_status.Refresh()
            Application.DoEvents()
            Return True

        End If
        Return False
    End Function

    ''' <summary>
    ''' Resets received, the byte count and the stored error before downloading, since the read
    ''' callbacks read all three; the loop then pumps events until the chain finishes.
    ''' </summary>
    Public Sub loadData()
        Try
            If (boolclient <> False) Then
                lblInfo.Refresh()
                lblInfo.Text = "Downloading the List Of Updates..(WXBRL)"
                received = False
                _iTotalBytes = 0
                _oError = Nothing

                downloadClient()
                boolclient = False

                Do While received = False
                    Application.DoEvents()
                Loop
                ' Brings a failure from the callback thread back onto this thread, so the handler
                ' below resets the UI and rethrows.
                If _oError IsNot Nothing Then Throw _oError

                List_status.Refresh()
                For i = 0 To List_status.Items.Count - 1
                    If (List_status.Items.Item(i).Text = "WXBRL Update") Then
                        TopItem = List_status.Items.Item(i)
                        List_status.TopItem = TopItem
                        List_status.Items.Item(i).Checked = True
                    End If
                Next
                List_status.Refresh()
                ProgressBar1.Value = 0
                ProgressBar1.Minimum = 0
                ProgressBar1.Maximum = 0
                ProgressBar1.Visible = False

            End If
        Catch ex As Exception
            received = True
            boolclient = False


            List_status.Refresh()
            ProgressBar1.Value = 0
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = 0
            ProgressBar1.Visible = False
            Throw
        End Try
        Me.Refresh()

        lblInfo.Refresh()
        ' The FormClosing handler checks for this exact text to skip its confirmation prompt.
        lblInfo.Text = "Live Update Complete !"

    End Sub

    ''' <summary>
    ''' Restores only the files in WXBRLAppBackup, overwriting the current copies; a file that fails
    ''' to copy is skipped so the rest are still restored.
    ''' </summary>
    Private Sub RollBack()
        Dim Rolldir As New DirectoryInfo(System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup")
        For Each backupFile As FileInfo In Rolldir.GetFiles()
            Try
                File.Copy(backupFile.FullName, System.Windows.Forms.Application.StartupPath & "\" & backupFile.Name, True)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Private Sub btn_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' liveupdate.xml is copied into Config, so the next compareXML treats the new revision as
    ''' installed; every other file in WXBRLTemp is unpacked as a zip into the startup folder.
    ''' </summary>
    Private Sub movefile()
        IsMove = True
        Dim Updatedir As New DirectoryInfo(System.Windows.Forms.Application.StartupPath & "\WXBRLTemp")
        For Each updateFile As FileInfo In Updatedir.GetFiles()
            Try
                If (updateFile.Name.Trim.ToLower = "liveupdate.xml") Then
                    File.Copy(updateFile.FullName, System.Windows.Forms.Application.StartupPath & "\Config\" & updateFile.Name, True)
                Else
                    unpack(updateFile.FullName, System.Windows.Forms.Application.StartupPath)
                End If
            Catch ex As Exception
            End Try
        Next

    End Sub


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Disabling the timer on its first tick makes it fire only once.
        Me.Timer1.Enabled = False
    End Sub

    ''' <summary>
    ''' Both backup folders are recreated empty first, so the copies below, which do not overwrite,
    ''' cannot collide with files from an earlier run. WXBRL.exe goes to WVATTempBackup, while the
    ''' other files go to WXBRLAppBackup.
    ''' </summary>
    Private Sub CreateBackup()
        If System.IO.Directory.Exists(System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup") Then
            System.IO.Directory.Delete(System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup", True)
            System.IO.Directory.CreateDirectory(System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup")
            System.IO.File.SetAttributes(System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup", FileAttributes.Normal)
        Else
            System.IO.Directory.CreateDirectory(System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup")
            System.IO.File.SetAttributes(System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup", FileAttributes.Normal)
        End If

        If System.IO.Directory.Exists(System.Windows.Forms.Application.StartupPath & "\WVATTempBackup") Then
            System.IO.Directory.Delete(System.Windows.Forms.Application.StartupPath & "\WVATTempBackup", True)
            System.IO.Directory.CreateDirectory(System.Windows.Forms.Application.StartupPath & "\WVATTempBackup")
            System.IO.File.SetAttributes(System.Windows.Forms.Application.StartupPath & "\WVATTempBackup", FileAttributes.Normal)
        Else
            System.IO.Directory.CreateDirectory(System.Windows.Forms.Application.StartupPath & "\WVATTempBackup")
            System.IO.File.SetAttributes(System.Windows.Forms.Application.StartupPath & "\WVATTempBackup", FileAttributes.Normal)
        End If

        ''''''''WXBRL.exe''''''''
        If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\WXBRL.exe") Then
            System.IO.File.Copy(System.Windows.Forms.Application.StartupPath & "\WXBRL.exe", System.Windows.Forms.Application.StartupPath & "\WVATTempBackup\WXBRL.exe")
        End If

        ''''''''WebControl.dll'''''''''
        If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\WebControl.dll") Then
            System.IO.File.Copy(System.Windows.Forms.Application.StartupPath & "\WebControl.dll", System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup\WebControl.dll")
        End If

        If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\WebControlCS.dll") Then
            System.IO.File.Copy(System.Windows.Forms.Application.StartupPath & "\WebControlCS.dll", System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup\WebControlCS.dll")
        End If

        ''''''''liveupdate.xml'''''''''
        If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\Config\liveupdate.xml") Then
            System.IO.File.Copy(System.Windows.Forms.Application.StartupPath & "\Config\liveupdate.xml", System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup\liveupdate.xml")
        End If

        ''''''''XLU.exe'''''''''
        If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\XLU.exe") Then
            System.IO.File.Copy(System.Windows.Forms.Application.StartupPath & "\XLU.exe", System.Windows.Forms.Application.StartupPath & "\WXBRLAppBackup\XLU.exe")
        End If

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The check runs on a worker thread so the form can appear while liveupdate.xml downloads;
        ' the comparison happens in RunWorkerCompleted.
        bkwstart.RunWorkerAsync()
    End Sub

    Private Sub bkwstart_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bkwstart.DoWork
        Try
            DownloadUpdatexml() ' download liveupdate.xml
        Catch ex As Exception
            CloseAndRunApp()

        End Try

    End Sub

    ''' <summary>
    ''' Runs back on the UI thread after DoWork, so compareXML and loadData may update controls
    ''' directly.
    ''' </summary>
    Private Sub bkwstart_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bkwstart.RunWorkerCompleted
        Try

            If (compareXML()) Then
                'compare maxrevisionno and minrevisionno of the server and installed versions
                If (RevisionC < RevisionS) Or ((RevisionC = RevisionS) And (TokenC < TokenS)) Then
                    loadData()
                    Dim result As DialogResult
                    result = MessageBox.Show("Do you want to apply updates , Application will restart?", "WEB-XBRL Live Update", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                    If result = DialogResult.Yes Then
                        Dim p As System.Diagnostics.Process
                        ' Asks each running WXBRL process to close its main window and waits for
                        ' it to exit, so its files can be replaced.
                        For Each p In System.Diagnostics.Process.GetProcessesByName("WXBRL")
                            p.CloseMainWindow()
                            p.WaitForExit()
                        Next
                        Try
                            CreateBackup()
                            movefile()
                        Catch ex As Exception
                            ' Any exception during backup or copying restores the files saved in
                            ' WXBRLAppBackup.
                            RollBack()
                        End Try
                        ' AppUp.exe is started after the files are replaced, and End then stops
                        ' this process; if the user answers No, the form stays open.
                        System.Diagnostics.Process.Start(System.Windows.Forms.Application.StartupPath & "\AppUp.exe")
                        End
                    End If
                End If
            End If

        Catch ex As Exception
            CloseAndRunApp()
        End Try
    End Sub

    ''' <summary>
    ''' Starts WXBRL.exe only when it exists, but always ends this process.
    ''' </summary>
    Private Sub CloseAndRunApp()
        If File.Exists(System.Windows.Forms.Application.StartupPath & "\WXBRL.exe") Then
            System.Diagnostics.Process.Start(System.Windows.Forms.Application.StartupPath & "\WXBRL.exe")
        End If
        End
    End Sub


End Class

' Downloads one HTTP resource into a file on disk and reports progress and errors to a
' frmFileDownload form. The constructors only store the URL, optional server and proxy
' credentials, proxy settings, target folder and form. downloadFile does all the work in order: it
' sets the optional proxy, sends the request and takes the file name from the final response
' address. It then builds the target path, asks before replacing an existing file, and copies the
' response body through a Latin-1 writer. Progress goes to HandleStatus, and any failure goes to
' EnableDownloadAgainAfterError instead of being thrown to the caller.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Security.Permissions

''' <summary>
''' Each instance holds one download's settings, fixed at construction; only the writer and target
''' file path change when downloadFile runs.
''' </summary>
Public Class CDownload
    Private ReadOnly UriToResolve As String
    Private ReadOnly proxy As Boolean
    Private ReadOnly normalUserName As String
    Private ReadOnly normalPassword As String
    Private ReadOnly proxyServer As String
    Private ReadOnly proxyUserName As String
    Private ReadOnly proxyPassword As String
    Private ReadOnly proxyPort As Int32
    Private ReadOnly DownloadFolder As String
    ''' <summary>
    ''' Receives progress through HandleStatus and each caught failure through
    ''' EnableDownloadAgainAfterError.
    ''' </summary>
    Private ReadOnly frmMain As frmFileDownload = Nothing
    Private pfileWriter As StreamWriter = Nothing
    Private sFile As String = Nothing

    Public Sub New(ByVal url As String, ByVal normalUser As String, ByVal normalPass As String, ByVal proxy As Boolean, ByVal proxyServer As String, ByVal proxyPort As Int32, ByVal proxyUser As String, ByVal proxyPass As String, ByVal folderOnDisk As String, ByVal frmMain As frmFileDownload)
        UriToResolve = url
        normalUserName = normalUser
        normalPassword = normalPass
        Me.proxy = proxy
        Me.proxyServer = proxyServer
        proxyUserName = proxyUser
        proxyPassword = proxyPass
        Me.proxyPort = proxyPort
        DownloadFolder = folderOnDisk
        Me.frmMain = frmMain
    End Sub

    Public Sub New(ByVal url As String, ByVal frmMain As frmFileDownload)
        ' Defaults are no credentials, no proxy and the fixed folder C:\temp\; the Nothing user
        ' names make downloadFile skip both credential steps.
        Me.New(url, Nothing, Nothing, False, Nothing, 0, Nothing, Nothing, "C:\temp\", frmMain)
    End Sub

    Public Sub New(ByVal fileURL As String, ByVal folderOnDisk As String, ByVal frmMain As frmFileDownload)
        Me.New(fileURL, Nothing, Nothing, False, Nothing, 0, Nothing, Nothing, folderOnDisk, frmMain)
    End Sub

    Public Sub downloadFile()
        Dim l As Integer = 1024
        ' An upper bound of l+1 gives 1026 slots, and each read fills at most the first 1024.
        Dim c() As Char = New Char(l + 1) {}
        Dim bSuccess As Boolean = False
        Dim response As HttpWebResponse = Nothing
        ' Reaching the response sets bSuccess, as does every catch, so the body runs a single
        ' pass.
        Do While bSuccess = False
            Try

                Dim proxyInfo As IWebProxy
                Dim responseReader As StreamReader
                If proxy = True Then
                    proxyInfo = New WebProxy(proxyServer, proxyPort)
                    CType(proxyInfo, WebProxy).BypassProxyOnLocal = True
                    ' Select sets the process-wide default proxy, which the request created next
                    ' picks up, and it stays set for later requests as well.
                    GlobalProxySelection.Select = proxyInfo
                End If
                Dim request As HttpWebRequest = CType(WebRequest.Create(UriToResolve), HttpWebRequest)
                request.AllowAutoRedirect = True
                ' VB treats Nothing and an empty string as equal, so an empty user name also sends
                ' no credentials; the proxy check below works the same way.
                If normalUserName <> Nothing Then
                    request.Credentials = New NetworkCredential(normalUserName, normalPassword)
                End If
                If proxyUserName <> Nothing Then
                    request.Proxy.Credentials = New NetworkCredential(proxyUserName, proxyPassword)
                End If
                ' Error statuses and connection failures surface here as a WebException, handled
                ' by the outer catch.
                response = CType(request.GetResponse(), HttpWebResponse)
                ' ResponseUri is the address after any redirects, so the name comes from the final
                ' URL.
                Dim realPath As String = response.ResponseUri.AbsolutePath
                Dim slashPosition As Int32 = InStrRev(realPath, "/")
                Dim destinationPath As String
                Dim fileName As String
                If slashPosition > 0 And Len(realPath) > 1 Then
                    ' InStrRev is 1-based and Substring is 0-based, so for /files/a.zip the
                    ' position 7 yields a.zip; a bare / path takes the default name.
                    fileName = realPath.Substring(slashPosition)
                Else
                    fileName = "default.htm"
                End If
                Console.WriteLine("file Name is {0}", fileName)
                Console.WriteLine(response.StatusDescription)
                bSuccess = True
                ' ContentLength is -1 when the server sends no length.
                Dim length As Int64 = response.ContentLength

                frmMain.HandleStatus(length, False)
                ' A folder shorter than three characters sets no paths here, so destinationPath
                ' stays Nothing for the steps below.
                If DownloadFolder.Length >= 3 Then
                    Dim index As Int32 = DownloadFolder.LastIndexOf("\")
                    If index = DownloadFolder.Length Then
                        destinationPath = DownloadFolder
                        sFile = DownloadFolder + fileName
                    Else
                        ' destinationPath is still Nothing here, which VB compares equal to "". So
                        ' the folder comes from DownloadFolder, and "C:\temp" becomes "C:\temp\".
                        If (destinationPath = "") Then
                            destinationPath = DownloadFolder
                        End If
                        If (Right(destinationPath, 1) <> "\") Then
                            destinationPath = DownloadFolder + "\"
                        End If
                        sFile = destinationPath + fileName
                    End If
                End If
                Try
                    If File.Exists(sFile) Then
                        Dim dialog As DialogResult = MessageBox.Show("File Already Exist..Delete it..", "File Exists", MessageBoxButtons.OKCancel)
                        If dialog = DialogResult.OK Then
                            File.Delete(sFile)
                        Else
                            ' This is not an IOException, so it passes the inner catch and reaches
                            ' the outer general catch, which reports it to the form.
                            Throw New ApplicationException("File exists change the file name before downloading")
                        End If

                    End If
                    Dim requestPermissions As FileIOPermission = Nothing
                    Try

                        requestPermissions = New FileIOPermission(FileIOPermissionAccess.AllAccess, destinationPath)
                        ' CreateNew fails if the file appeared again after the check;
                        ' FileShare.None keeps other openers out while writing.
                        pfileWriter = New StreamWriter(New FileStream(sFile, FileMode.CreateNew, FileAccess.Write, FileShare.None), Encoding.GetEncoding(28591))

                    Catch ae As ArgumentNullException
                        bSuccess = True
                        frmMain.EnableDownloadAgainAfterError(ae)
                    Catch ae As ArgumentException
                        bSuccess = True
                        frmMain.EnableDownloadAgainAfterError(ae)
                    Catch e2 As Exception
                        bSuccess = True
                        frmMain.EnableDownloadAgainAfterError(e2)

                    End Try

                Catch ioe As IOException
                    bSuccess = True
                    frmMain.EnableDownloadAgainAfterError(ioe)

                End Try
                ' Nothing is read once the file could not be opened; that error is already reported.
                If pfileWriter Is Nothing Then Exit Try
                ' Latin-1 maps each byte to one character and back, and no byte order mark is taken
                ' away, so the file gets the bytes as sent.
                responseReader = New System.IO.StreamReader(response.GetResponseStream, System.Text.Encoding.GetEncoding(28591), False)
                Dim nRead As Int32
                ' Read returns the number of characters taken, and returns 0 at the end of the
                ' stream, which ends the loop.
                nRead = responseReader.Read(c, 0, l)

                Do While nRead > 0
                    pfileWriter.Write(c, 0, nRead)
                    ' length counts down the bytes still expected: 3000 becomes 1976 after
                    ' the first full read of 1024.
                    length -= nRead
                    frmMain.HandleStatus(length, True)
                    nRead = responseReader.Read(c, 0, l)
                Loop
                ' A final 0 reports completion even when ContentLength was -1 and length went
                ' negative.
                frmMain.HandleStatus(0, True)
            Catch wex As WebException
                Console.WriteLine("A WebException has been caught!")
                Console.WriteLine(wex.ToString())
                ' ProtocolError means the server answered with an error status rather than failing
                ' to connect.
                If wex.Status = WebExceptionStatus.ProtocolError Then
                    Console.Write("The protocol error returned by the server is ")
                    Console.WriteLine(wex.Message)
                    Console.WriteLine()
                End If
                If Not (wex.Response Is Nothing) Then
                    ' Closing the error response frees its connection.
                    wex.Response.Close()
                End If
                bSuccess = True
                frmMain.EnableDownloadAgainAfterError(wex)
            Catch uriEx As UriFormatException
                Console.WriteLine("A URIFormatException has been caught!")
                Console.WriteLine(uriEx.ToString())
                bSuccess = True
                frmMain.EnableDownloadAgainAfterError(uriEx)
            Catch e As Exception
                bSuccess = True
                frmMain.EnableDownloadAgainAfterError(e)
            Finally
                If Not (pfileWriter Is Nothing) Then
                    ' Closing writes the writer's buffered characters to the file and releases the
                    ' file for other openers.
                    pfileWriter.Close()
                End If
                ' Closing the response frees its connection for the next download from this host.
                If Not (response Is Nothing) Then
                    response.Close()
                End If
            End Try
        Loop
    End Sub
End Class

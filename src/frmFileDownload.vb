''' <summary>
''' The main window: takes the address, the folder to save into and the optional login and proxy,
''' runs CDownload on a background thread and shows its reports on the status line.
''' </summary>
Public Class frmFileDownload
    Inherits Form

    Friend ReadOnly txtURL As New TextBox
    Friend ReadOnly txtFolder As New TextBox
    Friend ReadOnly txtUserName As New TextBox
    Friend ReadOnly txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Friend ReadOnly chkUseProxy As New CheckBox With {.Text = "Use proxy"}
    Friend ReadOnly txtProxyServer As New TextBox
    ''' <summary>
    ''' The port box runs from 0 to 65535, so the CInt in btnDownload_Click always fits in an
    ''' Integer.
    ''' </summary>
    Friend ReadOnly numProxyPort As New NumericUpDown With {.Maximum = Net.IPEndPoint.MaxPort}
    Friend ReadOnly txtProxyUserName As New TextBox
    Friend ReadOnly txtProxyPassword As New TextBox With {.UseSystemPasswordChar = True}
    Friend WithEvents btnDownload As New Button With {.Text = "Download"}
    ''' <summary>
    ''' A height of 0 in MaximumSize leaves the height free, so a long error message wraps at 300
    ''' pixels instead of widening the window.
    ''' </summary>
    Friend ReadOnly lblStatus As New Label With {.AutoSize = True, .MaximumSize = New Size(300, 0)}

    Public Sub New()
        Text = "HTTP Downloader"
        AutoSize = True
        Dim layout As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True}
        ' Captions and fields are matched by index, so both arrays must keep the same length and
        ' order; the empty captions sit beside the check box, the button and the status line.
        Dim captions() As String = {"URL", "Save into folder", "User name", "Password", "", "Proxy server", "Proxy port", "Proxy user name", "Proxy password", "", ""}
        Dim fields() As Control = {txtURL, txtFolder, txtUserName, txtPassword, chkUseProxy, txtProxyServer, numProxyPort, txtProxyUserName, txtProxyPassword, btnDownload, lblStatus}
        For i As Integer = 0 To fields.Length - 1
            ' With two columns the panel fills row by row, so each caption lands in the left
            ' column and its field in the right.
            layout.Controls.Add(New Label With {.Text = captions(i), .AutoSize = True})
            If fields(i) IsNot lblStatus Then fields(i).Width = 300
            fields(i).TabIndex = i
            layout.Controls.Add(fields(i))
        Next
        Controls.Add(layout)
    End Sub

    Private Sub btnDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDownload.Click
        ' A disabled Download button marks a running download; HandleStatus and
        ' EnableDownloadAgainAfterError test it to decide whether a report still counts.
        btnDownload.Enabled = False
        Dim download As New CDownload(txtURL.Text, txtUserName.Text, txtPassword.Text, chkUseProxy.Checked, txtProxyServer.Text, CInt(numProxyPort.Value), txtProxyUserName.Text, txtProxyPassword.Text, txtFolder.Text, Me)
        ' A background thread does not keep the process alive if the window is closed
        ' mid-download.
        Dim worker As New Threading.Thread(AddressOf download.downloadFile) With {.IsBackground = True}
        worker.Start()
    End Sub

    ' Called on the download thread. Once Download is enabled again the download has ended, and
    ' later reports of it are ignored, so the status keeps its first error.
    Public Sub HandleStatus(ByVal length As Long, ByVal running As Boolean)
        If InvokeRequired Then
            ' BeginInvoke queues the same call on the window's thread and returns at once, so the
            ' download thread never waits on the UI.
            BeginInvoke(New Action(Of Long, Boolean)(AddressOf HandleStatus), length, running)
        ElseIf btnDownload.Enabled Then
        ElseIf Not running Then
            ' A call of (3000, False) shows the size, (1000, True) shows 1000 remaining, and (0,
            ' True) ends the download.
            lblStatus.Text = "Size: " & length & " bytes"
        ElseIf length <> 0 Then
            lblStatus.Text = "Remaining: " & length & " bytes"
        Else
            lblStatus.Text = "Download complete"
            btnDownload.Enabled = True
        End If
    End Sub

    Public Sub EnableDownloadAgainAfterError(ByVal e As Exception)
        If InvokeRequired Then
            BeginInvoke(New Action(Of Exception)(AddressOf EnableDownloadAgainAfterError), e)
        ElseIf Not btnDownload.Enabled Then
            ' Only an error that arrives while a download runs is shown, and it ends that
            ' download.
            lblStatus.Text = e.Message
            btnDownload.Enabled = True
        End If
    End Sub
End Class

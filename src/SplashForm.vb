''' <summary>
''' Splash that ExecutableInfo runs on its own UI thread while the main program starts: the logo,
''' the application name, the company and a line for progress. It sets readyEvent once it is shown.
''' </summary>
Public Class SplashForm
    Inherits Form

    Private ReadOnly _readyEvent As ManualResetEvent
    Private ReadOnly _logo As New PictureBox()
    Private ReadOnly _applicationName As New Label()
    Private ReadOnly _companyName As New Label()
    Private ReadOnly _progress As New Label()

    Public Sub New(ByVal info As ExecutableInfo, ByVal readyEvent As ManualResetEvent)
        _readyEvent = readyEvent

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(400, 250)
        Text = info.ApplicationName
        Icon = New Icon(info.ApplicationIconStream)

        _logo.SetBounds(0, 0, 400, 160)
        ' A cropped logo keeps its size and is cut at the edges; otherwise it is scaled to fit.
        If info.CropLogoImage Then
            _logo.SizeMode = PictureBoxSizeMode.CenterImage
        Else
            _logo.SizeMode = PictureBoxSizeMode.Zoom
        End If
        _logo.Image = Image.FromStream(info.LogoImageStream)

        _applicationName.SetBounds(10, 165, 380, 30)
        _applicationName.Font = New Font(Font.FontFamily, 14)
        _applicationName.Text = info.ApplicationName
        _companyName.SetBounds(10, 195, 380, 20)
        _companyName.Text = info.CompanyName
        _progress.SetBounds(10, 220, 380, 20)

        Controls.AddRange(New Control() {_logo, _applicationName, _companyName, _progress})
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        _readyEvent.Set()
    End Sub

    Friend Sub SetProgress(ByVal message As String, ByVal current As Integer, ByVal max As Integer)
        _progress.Text = String.Format("{0} ({1}/{2})", message, current, max)
    End Sub

    Friend Sub ShowException(ByVal ex As Exception)
        MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

End Class

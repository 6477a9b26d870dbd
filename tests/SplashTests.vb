' The splash's WinForms thread under Mono has been seen to die when tests ran beside it, leaving
' InitializeUI waiting; the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SplashTests

    <Fact>
    Public Sub SplashShowsInfoAndProgressAndLoginReadyClosesIt()
        Dim info As New ExecutableInfo()
        info.InitializeUI()
        Dim splash = System.Windows.Forms.Application.OpenForms.OfType(Of SplashForm)().Single()
        Dim texts = Function() splash.Controls.Cast(Of Control)().Select(Function(c) c.Text).ToList()
        Assert.Contains(info.ApplicationName, texts())
        Assert.Contains(info.CompanyName, texts())

        info.SetProgress("Loading", 1, 3)
        Assert.Contains("Loading (1/3)", texts())

        info.LoginReady()
        Assert.True(splash.IsDisposed)
        info.Dispose()
    End Sub

    <Fact>
    Public Sub ReportExceptionWithoutSplashWritesStandardError()
        Dim errors As New StringWriter()
        Dim standardError = Console.Error
        Console.SetError(errors)
        Try
            Call New ExecutableInfo().ReportException(New ApplicationException("Main executable not found."))
        Finally
            Console.SetError(standardError)
        End Try
        Assert.Contains("Main executable not found.", errors.ToString())
    End Sub

End Class

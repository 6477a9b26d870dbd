' Shows a splash form on its own UI thread and exposes fixed branding values, such as the name and
' the icon and logo resource streams. It derives from MarshalByRefObject, so callers in another
' AppDomain use it by reference. InitializeUI blocks the calling thread until the ManualResetEvent
' handed to the form on the new thread is set. LoginReady and Dispose both end in CloseSplash.
Imports System.Threading
Imports System.IO

Partial Public Class ExecutableInfo
    Inherits MarshalByRefObject

    Private Shared _splash As SplashForm

    ''' <summary>
    ''' The event is closed only after WaitOne returns, so the caller resumes only once the form
    ''' side has set it.
    ''' </summary>
    Public Sub InitializeUI()
        Dim uiThread As Thread
        Dim readyEvent As New ManualResetEvent(False)
        uiThread = New Thread(New ParameterizedThreadStart(AddressOf InitUIThreadProc))
        uiThread.Start(readyEvent)
        readyEvent.WaitOne()
        readyEvent.Close()
    End Sub

    Private Sub InitUIThreadProc(ByVal state As Object)
        ' The form is stored in a shared field, so every instance refers to the most recently
        ' created splash.
        _splash = New SplashForm(Me, CType(state, ManualResetEvent))
        state = Nothing
        ' Runs a message loop on this thread until the splash form closes, so the thread lives as
        ' long as the form.
        System.Windows.Forms.Application.Run(_splash)
    End Sub

    Public ReadOnly Property ApplicationIconStream() As Stream
        Get
            Return Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("VALDEZO.CYTEBEX.Application.logo.ico")
        End Get
    End Property

    Public ReadOnly Property ApplicationName() As String
        Get
            Return "IxreLia PM"
        End Get
    End Property

    Public ReadOnly Property LogoImageStream() As Stream
        Get
            Return Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("VALDEZO.CYTEBEX.Application.logo2.PNG")
        End Get
    End Property

    Public ReadOnly Property CompanyName() As String
        Get
            Return "IxreLia"
        End Get
    End Property

    Public ReadOnly Property CropLogoImage() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub LoginReady()
        CloseSplash()
    End Sub

    ''' <summary>
    ''' Returning Nothing gives the remoting lease no expiry, so a cross-AppDomain reference does
    ''' not time out.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub Dispose()
        CloseSplash()
    End Sub

    Private Delegate Sub CloseHandler()
    Private Delegate Sub ReportExceptionHandler(ByVal ex As Exception)
    Private Delegate Sub SetProgressHandler(ByVal message As String, ByVal current As Integer, ByVal max As Integer)

End Class

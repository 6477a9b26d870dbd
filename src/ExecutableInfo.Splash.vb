Partial Public Class ExecutableInfo

    ''' <summary>
    ''' Closes the splash on its own thread. Does nothing when it was never shown or is closed.
    ''' </summary>
    Private Sub CloseSplash()
        Dim splash = _splash
        _splash = Nothing
        If splash IsNot Nothing AndAlso Not splash.IsDisposed Then
            splash.Invoke(New CloseHandler(AddressOf splash.Close))
        End If
    End Sub

    ''' <summary>
    ''' Shows the error in a message box on the splash, or writes it to standard error when there
    ''' is no splash.
    ''' </summary>
    Public Sub ReportException(ByVal ex As Exception)
        Dim splash = _splash
        If splash IsNot Nothing AndAlso Not splash.IsDisposed Then
            splash.Invoke(New ReportExceptionHandler(AddressOf splash.ShowException), ex)
        Else
            Console.Error.WriteLine(ex.Message)
        End If
    End Sub

    ''' <summary>
    ''' Called by the main program, across its AppDomain, to show its progress on the splash.
    ''' </summary>
    Public Sub SetProgress(ByVal message As String, ByVal current As Integer, ByVal max As Integer)
        Dim splash = _splash
        If splash IsNot Nothing AndAlso Not splash.IsDisposed Then
            splash.Invoke(New SetProgressHandler(AddressOf splash.SetProgress), message, current, max)
        End If
    End Sub

End Class

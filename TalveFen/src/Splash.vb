''' <summary>
''' One splash screen for the whole program. Every call may come from any thread: the form is
''' created on the thread that first shows it, and calls from other threads are marshalled to it.
''' </summary>
Public Module Splash
    Private ReadOnly SplashLock As New Object
    Private _frm As FrmActionSplashScreen

    Private Function GetForm(create As Boolean) As FrmActionSplashScreen
        SyncLock SplashLock
            If (_frm Is Nothing OrElse _frm.IsDisposed) AndAlso create Then
                _frm = New FrmActionSplashScreen()
                ' Creating the handle ties the form to this thread, so later calls can be
                ' marshalled to it.
                Dim h = _frm.Handle
            End If
            Return _frm
        End SyncLock
    End Function

    ''' <summary>Shows the message without a progress bar.</summary>
    Public Sub SplashShow(msg As String)
        Dim frm = GetForm(True)
        InvokeSub(frm, Sub()
                           frm.SetMessage(msg)
                           frm.ShowProgressBar(False)
                           If Not frm.Visible Then frm.Show()
                           frm.Refresh()
                       End Sub)
    End Sub

    Public Sub SplashHide()
        Dim frm = GetForm(False)
        InvokeSub(frm, Sub() If frm.Visible Then frm.Hide())
    End Sub

    Public Function SplashIsShowing() As Boolean
        Dim frm = GetForm(False)
        Return InvokeFunc(frm, Function() frm.Visible)
    End Function

    Public Sub SplashSetTopmost(topMost As Boolean)
        Dim frm = GetForm(False)
        InvokeSub(frm, Sub() frm.TopMost = topMost)
    End Sub
End Module

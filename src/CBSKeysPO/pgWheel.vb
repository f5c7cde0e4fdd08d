Imports System.Threading

Public Class pgWheel

    Private Thread1 As Threading.Thread
    ' The form the wait thread shows.
    Private f As frmWait

    Public Sub ShowWaitScreen(ByVal strMessage As String)
        Try
            Thread1 = New Threading.Thread(AddressOf MakeItHappen)
            ' The message reaches the form through the thread name.
            Thread1.Name = strMessage
            Thread1.Start()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MakeItHappen(ByVal strMsg As String)
        Try
            ' Created inside the Try: an abort that lands while the form loads its images
            ' reaches this thread's handlers, not the process.
            f = New frmWait
            f.StartPosition = FormStartPosition.CenterScreen
            f.SetMessage(Threading.Thread.CurrentThread.Name)
            ' Blocks this thread until the form closes or the thread aborts.
            f.ShowDialog()
        Catch ex As Exception

        Finally
            Try
                If Not f Is Nothing Then
                    f.Dispose()
                    f = Nothing
                End If
            Catch ex As Exception

            End Try
        End Try
    End Sub

    Public Sub CloseWaitScreen()
        Try
            ' Closing the form lets ShowDialog end as it should, which Mono needs to enable the
            ' other windows again. A thread whose form has no window yet is aborted.
            If Not f Is Nothing AndAlso f.IsHandleCreated Then
                f.Invoke(New MethodInvoker(AddressOf f.Close))
                Thread1.Join()
            Else
                ' Aborting still runs MakeItHappen's Finally, which disposes the form.
                Thread1.Abort(Nothing)
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class

''' <summary>
''' Wait dialog whose label shows the text passed to SetMessage.
''' </summary>
Public Class frmWait

    Public Sub SetMessage(ByVal strMessage As String)
        Try
            ' Any exception from setting the label is caught and ignored.
            lblMsg.Text = strMessage
        Catch ex As Exception

        End Try
    End Sub
End Class

''' <summary>
''' Shows a CheckSocket's status as text. The progress bar stays hidden except while transferring,
''' when its 0 to 1 range directly displays the mStatusTransferPercent fraction. A Nothing socket
''' only hides the bar and leaves the text unchanged.
''' </summary>
Public Class ctrlProgressStatus
    Friend Sub Update(ByVal aSock As CheckSocket)
        progMain.Visibility = Windows.Visibility.Hidden
        If Not aSock Is Nothing Then
            Select Case aSock.mStatus
                Case CheckSocket.eStatus.eConnecting
                    lbldlStatus.Text = "Connecting..."
                Case CheckSocket.eStatus.eConnected
                    lbldlStatus.Text = "Connected..."
                Case CheckSocket.eStatus.eFailedConnect
                    lbldlStatus.Text = "Unable to connect"
                Case CheckSocket.eStatus.eTransferring
                    lbldlStatus.Text = "Downloading " & aSock.ProgIDDesc
                    progMain.Visibility = Windows.Visibility.Visible
                    progMain.Maximum = 1
                    progMain.Minimum = 0
                    progMain.Value = aSock.mStatusTransferPercent

                Case CheckSocket.eStatus.eUnzipping
                    lbldlStatus.Text = "Writing " & aSock.ProgIDDesc
                Case CheckSocket.eStatus.eComplete
                    lbldlStatus.Text = "Complete"
            End Select
        End If
    End Sub
End Class

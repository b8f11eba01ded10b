' Shows one BuildItem as a clickable tile whose type label is colored by build kind, and starts
' that build when clicked. A left click runs Launch, which starts TMain.exe from the build's
' folder with the argument FromLauncher. DoShutdown then moves to the UI thread, waits on
' CheckSocket and shuts the application down.
Imports System.Windows
Imports System.Windows.Media

Public Class BuildButton

    Dim mBuild As BuildItem

    Public Sub New(aBuild As BuildItem)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        Me.FontSize += 1
        Me.Margin = New Thickness(2)

        mBuild = aBuild

        lblType.Text = aBuild.aType
        lblMain.Text = aBuild.aVersion.ToString


        ' Unlisted types keep the label's default foreground, and Live and Live* share one color.
        Select Case aBuild.aType
            Case "Live", "Live*"
                lblType.Foreground = New SolidColorBrush(Colors.WhiteSmoke)
            Case "Beta"
                lblType.Foreground = New SolidColorBrush(Colors.Yellow)
            Case "CT"
                lblType.Foreground = New SolidColorBrush(Colors.Orange)
            Case "Dev"
                lblType.Foreground = New SolidColorBrush(Colors.Red)

        End Select

        lblDate.Text = aBuild.aDate.ToString

    End Sub

    Private Sub Launch()
        ' A backslash is added here, so mBuild.path is expected to be a folder path without a
        ' trailing separator.
        Dim path As String = mBuild.path & "\TMain.exe"

        LaunchIt(path)
    End Sub
    Private Sub LaunchIt(aPath As String)
        Process.Start(aPath, "FromLauncher")
        DoShutdown()
    End Sub
    Private Sub DoShutdown()
        ' Re-queues itself on the dispatcher when called from another thread, so that the wait and
        ' Shutdown always run on the UI thread.
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf DoShutdown))
            Return
        End If

        CheckSocket.WaitForOKToClose()
        System.Windows.Application.Current.Shutdown()
    End Sub

    Private Sub gridMain_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gridMain.MouseEnter
        gridMain.Background = New SolidColorBrush(Color.FromArgb(255, 40, 40, 40))
    End Sub

    Private Sub gridMain_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gridMain.MouseLeave
        gridMain.Background = New SolidColorBrush(Colors.Transparent)
    End Sub

    Private Sub gridMain_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gridMain.MouseLeftButtonDown
        Launch()
    End Sub
End Class

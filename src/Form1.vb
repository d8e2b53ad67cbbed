Imports System.Net

Public Class Form1
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this one client, which serves the
    ''' version check, the release-notes fetch and the file download.
    ''' </summary>
    Private WithEvents WC As New WebClient
    ''' <summary>
    ''' File name relative to the startup folder that stores the installed version; it stays empty
    ''' unless given on the command line.
    ''' </summary>
    Private fileVersion As String = ""
    ''' <summary>
    ''' Default used when no version file is read. The comparison is plain text, so "1.0" and "1.00"
    ''' count as different versions.
    ''' </summary>
    Private currentVersion As String = "1.0"
    Private versionUrl As String = "http://updates.example/app/version.txt"
    Private updateFileUrl As String = ""
    Private updateTextUrl As String = "http://updates.example/app/updates.txt"
    Private processID As String = ""
    ''' <summary>
    ''' Counts Timer1 ticks; the form closes once it reaches 30.
    ''' </summary>
    Private countdown As Integer = 0

    ''' <summary>
    ''' Reads arguments shaped like -name=value. Names match case-insensitively, and values lose
    ''' line breaks and outer spaces.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For Each A As String In My.Application.CommandLineArgs
            Dim Pair() As String = Split(A, "=", 2)
            Select Case Pair(0).ToLower
                Case "-fileversion"
                    fileVersion = Pair(1).Replace(vbCr, "").Replace(vbLf, "").Trim

                Case "-versionurl"
                    versionUrl = Pair(1).Replace(vbCr, "").Replace(vbLf, "").Trim

                Case "-updatefileurl"
                    updateFileUrl = Pair(1).Replace(vbCr, "").Replace(vbLf, "").Trim

                Case "-processid"
                    processID = Pair(1).Replace(vbCr, "").Replace(vbLf, "").Trim

                Case "-updatetexturl"
                    updateTextUrl = Pair(1).Replace(vbCr, "").Replace(vbLf, "").Trim

            End Select

        Next

    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' With fileVersion empty the path is the folder itself, which File.Exists reports as
        ' false, so neither branch runs and the default version stays.
        If IO.File.Exists(Application.StartupPath & "\" & fileVersion) Then
            currentVersion = IO.File.ReadAllText(Application.StartupPath & "\" & fileVersion)
        ElseIf fileVersion <> "" Then
            ' Close releases the handle that Create returns, leaving an empty file behind.
            IO.File.Create(Application.StartupPath & "\" & fileVersion).Close()
        End If

        Try

            ' This call only starts the request. The reply is handled in DownloadStringCompleted,
            ' so this Catch sees only errors raised at start, such as a malformed URL.
            WC.DownloadStringAsync(New Uri(versionUrl))

        Catch ex As Exception
            Label1.Text = "Connection Error"
            TextBox1.Text = "There was a error downloading the update." & vbNewLine & "Check you internet connection or firewall."

        End Try

    End Sub


    ''' <summary>
    ''' Both async downloads raise this event, so the bar follows whichever one is running.
    ''' </summary>
    Private Sub WC_DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs) Handles WC.DownloadProgressChanged
        ProgressBar1.Value = e.ProgressPercentage
    End Sub

    Private Sub DownloadStringCompleted(sender As Object, e As Net.DownloadStringCompletedEventArgs) Handles WC.DownloadStringCompleted

        Try
            ' Reading e.Result throws when the request failed, and that lands in the Catch below.
            If currentVersion.Trim() = e.Result.Trim() Then

                Label1.Text = "You are using the latest version."

                ' Twenty-one passes of 100 ms keep the window painting for about two seconds
                ' before it closes.
                For x = 0 To 20 Step 1
                    Threading.Thread.Sleep(100)
                    Application.DoEvents()
                Next

                Me.Close()

            Else

                Label1.Text = "There are new updates available."
                Application.DoEvents()

                ' This call is synchronous, so the UI thread waits for the notes text.
                DownloadUpdatetext()

                'update buttons
                ButtonUpdate.Enabled = True
                ButtonUpdate.Visible = True

            End If
        Catch ex As Exception
            Label1.Text = "Connection Error"
            TextBox1.Text = "There was a error downloading the update." & vbNewLine & "Check you internet connection or firewall."
        End Try

    End Sub


    Sub DownloadUpdatetext()

        TextBox1.Text = WC.DownloadString(updateTextUrl)
        TextBox1.SelectionLength = 0

    End Sub

#Region "download file"
    Private Sub ButtonUpdate_Click(sender As Object, e As EventArgs) Handles ButtonUpdate.Click

        ' Stops the auto-close countdown so the form stays open while downloading.
        Timer1.Stop()
        Timer1.Enabled = False
        ButtonUpdate.Enabled = False

        Label1.Text = "Downloading Updates"
        ProgressBar1.Value = 0

        Try
            ' The file goes to the same path RestartSoftware launches. DownloadFileCompleted then
            ' handles the result.
            WC.DownloadFileTaskAsync(New Uri(updateFileUrl), Application.StartupPath & "\update_tmp.exe")
        Catch ex As Exception
            Label1.Text = "Connection Error"
            TextBox1.Text = "There was a error downloading the update." & vbNewLine & "Check you internet connection or firewall."
        End Try

    End Sub

    Private Sub DownloadFileCompleted(sender As Object, e As ComponentModel.AsyncCompletedEventArgs) Handles WC.DownloadFileCompleted
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            Label1.Text = "Connection Error"
            TextBox1.Text = "There was a error downloading the update." & vbNewLine & "Check you internet connection or firewall."
            Exit Sub
        End If

        Label1.Text = "Restarting the Software"
        Application.DoEvents()

        RestartSoftware()

    End Sub
#End Region


    Sub RestartSoftware()

        Try
            ' Any failure here is swallowed, such as an empty or unknown id or an exited process,
            ' so the update goes on.
            Process.GetProcessById(processID).Kill()
        Catch ex As Exception
        End Try

        ' This gives about a second for the ended process to exit while the UI keeps responding.
        For x = 0 To 10
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Next

        Process.Start(Application.StartupPath & "\update_tmp.exe")
        Me.Close()

    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        Me.Close()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If countdown >= 30 Then
            Me.Close()
        End If

        ' The title shows the ticks left, e.g. countdown 5 gives "Software Update [25]".
        Me.Text = "Software Update [" & (30 - countdown).ToString & "]"
        countdown += 1
    End Sub


End Class

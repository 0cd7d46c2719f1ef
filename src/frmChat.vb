Public Class frmChat
    Public chatdisposed As Boolean = False


    Public Sub New()
        MyBase.New()
        ' SavePos overwrites ChatPosSave from here on, so shift restores the position saved before.
        config.ChatPos = config.ChatPosSave

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' get the config variables
        TextBoxUsername.Text = config.ChatUser
        CheckBoxChatLog.Checked = config.ChatLog
        CheckBoxPopUp.Checked = config.ChatPopUp
        ' set up the text box for chat input
        Me.AcceptButton = ButtonSend
        ' test box
        TextBoxChat = New TextBox
        TextBoxChat.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom
        TextBoxChat.Location = New System.Drawing.Point(148, 40)
        TextBoxChat.Name = "TextBoxChat"
        TextBoxChat.RightToLeft = System.Windows.Forms.RightToLeft.No
        TextBoxChat.Size = New System.Drawing.Size(382, 20)
        TextBoxChat.TabIndex = 1
        TextBoxChat.Text = ""
        ToolTip1.SetToolTip(TextBoxChat, "Type whatever you would like to say, send with <Enter> or the 'Send' button")
        GroupBox1.Controls.AddRange(New Control() {TextBoxChat})
        ' set up the labelchat
        LabelChat = New MyRichtextAutoScroll(GroupBox2, GroupBox2.Size, BorderStyle.None, True, RichTextBoxScrollBars.Vertical, DockStyle.Fill, False, maxlines)
        LabelChat.DetectUrls = True
        GroupBox2.Controls.AddRange(New Control() {LabelChat})


        ' set up the listbox
        ListBoxUsers = New ListBox
        ListBoxUsers.Dock = DockStyle.Fill
        ListBoxUsers.Location = New System.Drawing.Point(3, 16)
        ListBoxUsers.Name = "ListBoxUsers"
        ListBoxUsers.Size = New System.Drawing.Size(110, 316)
        ListBoxUsers.BorderStyle = BorderStyle.None
        ListBoxUsers.TabIndex = 0
        GroupBoxChatters.Controls.AddRange(New Control() {ListBoxUsers})

        ' setting up the timer
        TimerUsers = New Timers.Timer
        TimerUsers.AutoReset = True
        TimerUsers.Interval = 5000
        ' Elapsed changes the user list box, so it runs on the window's thread.
        TimerUsers.SynchronizingObject = Me
        TimerUsers.Start()

        ' vars
        users = New ArrayList
        RemoveHandler ChatEntry, AddressOf OnChatEntry
        AddHandler ChatEntry, AddressOf OnChatEntry
        maxdisplines = 100
        GroupBox2.Height = Me.Height - heightminus
        playerlogin = New playwav(startpath & config.ChatLoginSound)
        playerinbound = New playwav(startpath & config.ChatInboundSound)
        ' send a message that I logged in
        RaiseEvent ChatEntry(config.ChatUser, "logged in")

        TextBoxChat.Focus()
    End Sub

    ''' <summary>
    ''' ChatPos holds "top,left,height,width", the same order SavePos saves. With fewer than four
    ''' fields, posstr(i) throws. Non-numeric fields read as 0.
    ''' </summary>
    Public Sub shift()
        If config.ChatPos > "" Then
            Dim posstr(3) As String
            ' read the position config
            posstr = Split(config.ChatPos, ",")
            Dim value(3) As Long
            Dim i As Integer
            'read all 4 values
            For i = 0 To value.Length - 1
                value(i) = CInt(Val(posstr(i)))
            Next
            ' is the window within the bounds of the current screen?
            Dim framesize As Rectangle = Screen.PrimaryScreen.Bounds

            'check the bottom
            If value(0) + value(2) > framesize.Bottom Then
                value(0) = framesize.Bottom - value(2)
                ' is this still out of bounds ?
                If value(0) < 0 Then
                    ' reset the value
                    value(0) = 0
                    value(2) = framesize.Bottom
                End If
            End If
            'check the right
            If value(1) + value(3) > framesize.Right Then
                value(1) = framesize.Right - value(3)
                ' is this still out of bounds ?
                If value(1) < 0 Then
                    ' reset the value
                    value(1) = 0
                    value(3) = framesize.Right
                End If
            End If
            Me.Top = CInt(value(0))
            Me.Left = CInt(value(1))
            Me.Height = CInt(value(2))
            Me.Width = CInt(value(3))
        End If
    End Sub


    Public Shared lastchat As Integer = 0
    Public Shared WithEvents LabelChat As MyRichtextAutoScroll
    Public Shared Canvas As Drawing.Graphics
    Const maxlines As Integer = 16
    Public Shared maxdisplines As Integer
    Const heightminus As Integer = 120
    Public Shared chatlog As Log
    Public Shared playerlogin As playwav
    Public Shared playerinbound As playwav
    Public Shared users As ArrayList
    Public Shared WithEvents TimerUsers As Timers.Timer
    Public Shared WithEvents ListBoxUsers As ListBox
    Friend Shared WithEvents TextBoxChat As System.Windows.Forms.TextBox
    Public Shared modifying As Boolean

    Public Structure ChatUserEntry
        Dim user As String
        Dim tick As Integer
    End Structure

    ''' <summary>
    ''' done = False here means the local name was found and is still to be swapped. The Do loop
    ''' runs once, because done is set True after the swap. If the old name is absent, only
    ''' config.ChatUser changes.
    ''' </summary>
    Private Sub TextBoxUsername_validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxUsername.Validated
        Dim newone As New ChatUserEntry
        Dim element As New ChatUserEntry
        newone.user = TextBoxUsername.Text
        newone.tick = System.Environment.TickCount
        If users IsNot Nothing Then
            Dim done As Boolean = True

            Do
                For Each element In users
                    If element.user = config.ChatUser Then
                        done = False
                        GoTo searchdone
                    End If
                Next
searchdone:
                ' is my own username in the list?

                If done = False Then
                    Try
                        ' change my own listbox entry
                        SyncLock users.SyncRoot
                            users.Remove(element)
                            users.Add(newone)
                        End SyncLock
                        SyncLock ListBoxUsers.Items
                            ListBoxUsers.BeginUpdate()
                            ListBoxUsers.Items.Remove(config.ChatUser)
                            ListBoxUsers.Items.Add(newone.user)
                            ListBoxUsers.EndUpdate()
                        End SyncLock
                    Catch ex As Exception
                        If debugactive Then logger.write("chat change own username " & ex.Message)
                    End Try
                    done = True
                End If
            Loop Until done = True
            config.ChatUser = newone.user
        End If

    End Sub

    Private Sub SavePos(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Move, MyBase.Resize
        If started Then
            With config
                ' The order must match what shift reads back.
                .ChatPosSave = Trim(Str(Me.Top)) & "," & _
                    Trim(Str(Me.Left)) & "," & _
                    Trim(Str(Me.Height)) & "," & _
                    Trim(Str(Me.Width))
                If LabelChat IsNot Nothing Then
                    LabelChat.Update()
                End If
            End With
        End If
    End Sub


    Public Shared Event ChatEntry(ByVal user As String, ByVal message As String)

    ''' <summary>
    ''' Sound and bring-to-front happen only for other users. Every entry, even an empty message,
    ''' refreshes the sender's tick. Only non-empty messages are logged and shown.
    ''' </summary>
    Public Shared Sub OnChatEntry(ByVal user As String, ByVal message As String)
        Try
            If user <> config.ChatUser Then
                If message.StartsWith("logged in") Then
                    If config.AudioFeedback Then
                        playerlogin.PlayWav()
                    End If
                    If config.ChatPopUp = True Then
                        Win32Helper.BringToFront("Chat Window", False)
                    End If
                Else
                    If config.AudioFeedback Then
                        playerinbound.PlayWav()
                    End If
                    If config.ChatPopUp = True Then
                        Win32Helper.BringToFront("Chat Window", False)
                    End If
                End If
            End If
            checkuser(user)
            If message.Length > 0 Then
                Dim completemessage As String = user & ": " & message
                If config.ChatLog Then
                    chatlog.write(completemessage)
                End If
                ' The log line has no time. The display gets TimeString in front, for example
                ' "14:05:09 bob: hi".
                completemessage = TimeString & " " & completemessage
                LabelChat.AddText = completemessage
                lastchat = System.Environment.TickCount
                TextBoxChat.Focus()
            End If
        Catch ex As Exception
            If debugactive Then logger.write("OnChatEntry error " & ex.Message)
        End Try
    End Sub

    Delegate Sub ListBoxUsersAddCallback(ByVal user As String)
    ''' <summary>
    ''' If Invoke fails, the name is not added.
    ''' </summary>
    Public Shared Sub listboxusersAdd(ByVal user As String)
        If ListBoxUsers.InvokeRequired Then
            Dim d As New ListBoxUsersAddCallback(AddressOf listboxusersAdd)
            Try
                ListBoxUsers.Invoke(d, New Object() {user})
            Catch ex As Exception
                ' i dont care
            End Try
        Else
            SyncLock ListBoxUsers.Items
                ListBoxUsers.BeginUpdate()
                ListBoxUsers.Items.Add(user)
                ListBoxUsers.EndUpdate()
            End SyncLock
        End If
    End Sub


    ''' <summary>
    ''' A ChatUserEntry is a value copy, so the tick cannot be changed in place. A known user is
    ''' removed and re-added with the current tick, which also moves it to the end of the list. Only
    ''' a new user is added to the list box.
    ''' </summary>
    Public Shared Sub checkuser(ByVal user As String)
        ' is the user in the array?
        Try
            Dim element, newone As New ChatUserEntry
            Dim found As Boolean
            newone.tick = System.Environment.TickCount
            newone.user = user
            found = False
            SyncLock users.SyncRoot
                For Each element In users
                    If element.user = newone.user Then
                        found = True
                        GoTo searchdone
                    End If
                Next
            End SyncLock
searchdone:
            If found = False Then
                SyncLock users.SyncRoot
                    users.Add(newone)
                End SyncLock
                ' add to listbox
                listboxusersAdd(newone.user)
                Exit Sub
            End If
            ' update the timestamp
            SyncLock users.SyncRoot
                ' remove the element
                users.Remove(element)
                users.Add(newone)
            End SyncLock
        Catch ex As Exception
            If debugactive Then logger.write("error in checkuser " & ex.Message)
        End Try
    End Sub

    Delegate Function getChatTextCallBack() As String
    Public Shared Function getChatText() As String
        Dim res As String = ""
        If LabelChat.InvokeRequired Then
            Dim d As New getChatTextCallBack(AddressOf getChatText)
            Try
                res = LabelChat.Invoke(d)
            Catch ex As Exception
                ' i dont care
            End Try
        Else
            Try
                Dim messages(maxlines) As String
                messages = Split(LabelChat.Text, vbLf)
                If debugactive Then logger.write("chat lines request: " & Str(messages.Length))
                Dim numberwanted As Integer
                If messages.Length < maxlines + 1 Then
                    numberwanted = messages.Length
                Else
                    numberwanted = maxlines + 1
                End If
                Dim results(numberwanted) As String
                ' do a array copy
                Array.Copy(messages, messages.Length - numberwanted, results, 0, numberwanted)
                res = Join(results, vbCrLf)
            Catch ex As Exception
                If debugactive Then logger.write("error in getChatText " & ex.Message)
            End Try
        End If
        Return res
    End Function

    ''' <summary>
    ''' Each time the box is checked a new Log is created. Unchecking closes it and clears its file
    ''' name.
    ''' </summary>
    Private Sub CheckBoxChatLog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxChatLog.CheckedChanged
        config.ChatLog = CheckBoxChatLog.Checked
        If CheckBoxChatLog.Checked Then
            ' write the log
            chatlog = New Log
            chatlog.LogFile = configdir() & "\chatlog.txt"
        Else
            chatlog.close()
            chatlog.LogFile = ""
        End If
    End Sub

    Private Sub chat_resized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Canvas Is Nothing Then
        End If
    End Sub


    Private Sub ButtonSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSend.Click
        OnChatEntry(config.ChatUser, TextBoxChat.Text)
        TextBoxChat.Text = ""
    End Sub

    Public Shared Sub TextBoxChat_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBoxChat.KeyPress
        ' Above 80 characters only control keys such as Backspace get through, and the Enter
        ' handling below is skipped.
        If TextBoxChat.Text.Length > 80 Then
            ' don't add anymore
            If Not Char.IsControl(e.KeyChar) Then
                e.Handled = True
                Beep()
            End If
            Exit Sub
        End If
        If e.KeyChar = ChrW(13) Then
            OnChatEntry(config.ChatUser, TextBoxChat.Text)
            TextBoxChat.Text = ""
            e.Handled = True
        End If
    End Sub

    Public Shared Sub labelchat_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles LabelChat.KeyPress
        ' ignore all keyboard input into the labelchat
        e.Handled = True
        ' focus textboxchat
        TextBoxChat.Focus()
    End Sub

    Private Shared timerbusy As Boolean
    ''' <summary>
    ''' Runs on the chat window's thread (the timer's SynchronizingObject). If the previous pass is
    ''' still running, timerbusy makes this one skip. Each pass drops a user whose last entry is more
    ''' than 10000 ms old, so with the 5000 ms interval an idle user disappears 10 to 15 seconds after
    ''' their last entry.
    ''' </summary>
    Public Shared Sub TimerUsers_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerUsers.Elapsed
        ' interval = 5 seconds
        ' the tick limit (10 seconds ?)
        Dim limit As Integer = System.Environment.TickCount - 10000
        Dim element, idleuser As New ChatUserEntry
        Dim done As Boolean = True
        ' is this instance modifying ?
        If timerbusy Then
            If debugactive Then logger.write("Timer chat TimerUsers still running?")
            Exit Sub
        End If
        timerbusy = True
        Try
            Do
                ' Only one idle user is picked per scan, and it is removed after leaving the For
                ' Each, as removing from an ArrayList while enumerating it throws. The Do loop runs
                ' once, so each pass drops at most one user. A web user's entry changes the list on
                ' the server's thread, so the scan holds its lock.
                SyncLock users.SyncRoot
                    For Each element In users
                        ' find an element that has changed
                        ' dont remove myself
                        ' are we out of tickes ?
                        If element.user <> config.ChatUser Then
                            If element.tick < limit Then
                                idleuser = element
                                done = False
                                GoTo finish
                            End If
                        End If
                    Next
                End SyncLock
finish:
                ' is there anybody that has passed the time limit ?
                If done = False Then
                    ' remove the element that is idle for too long
                    Try
                        ' remove from array
                        SyncLock users.SyncRoot
                            users.Remove(idleuser)
                        End SyncLock
                        ' remove from view list
                        If ListBoxUsers.Items.Contains(idleuser.user) Then
                            ' re-write the view list to avoid flickering
                            SyncLock ListBoxUsers.Items
                                ListBoxUsers.BeginUpdate()
                                ListBoxUsers.Items.Remove(idleuser.user)
                                ListBoxUsers.EndUpdate()
                            End SyncLock
                        End If
                    Catch ex As Exception
                        If debugactive Then logger.write("chat timer " & ex.Message & " " & ex.StackTrace)
                    End Try
                    done = True
                End If
            Loop Until done = True
            If chatlog IsNot Nothing Then
                ' The writer opens with the first line and is gone once closed.
                Try
                    chatlog.flush()
                Catch
                End Try
            End If
        Catch ex As Exception
            ' After any error that escapes the inner Try, the timer stays stopped, so idle users
            ' are no longer dropped.
            TimerUsers.Stop()
            If debugactive Then logger.write("TimerUsers elapsed Error, stopped timer " & ex.Message)
        End Try
        ' This sits after the Try, so the guard is cleared even when an error stops the timer.
        timerbusy = False
    End Sub

    Public Shared Sub Link_Clicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles LabelChat.LinkClicked
        ' links come from other users, so only open web and mail links
        Dim target As Uri = Nothing
        ' Relative or unparsable link text is ignored.
        If Not Uri.TryCreate(e.LinkText, UriKind.Absolute, target) Then
            Exit Sub
        End If
        If target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps AndAlso _
            target.Scheme <> Uri.UriSchemeFtp AndAlso target.Scheme <> Uri.UriSchemeMailto Then
            Exit Sub
        End If
        System.Diagnostics.Process.Start(target.AbsoluteUri)
    End Sub

    Private Sub CheckBoxPopUp_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxPopUp.CheckedChanged
        config.ChatPopUp = CheckBoxPopUp.Checked
    End Sub

End Class

' Drives the program's real chat window and licence dialogs through xunit facts. Each fact sets up
' state with OpenMainWindow or UseOwnConfigFolder and undoes it in a Finally block or at its end.
' Message boxes are answered by a Dialogs watcher scoped with Using, and the facts inspect its
' Seen list. Chat facts call frmChat's members directly to stand in for web users and timer ticks.
' Licence facts write license.txt or camlicense.txt and then repeat licenser's start-up calls to
' see what the next start would read.
Imports System.Reflection
Imports System.Threading

''' <summary>
''' The owner's chat window and the licence dialogs, on the real forms. Keys used here are
''' ones the licence checks reject.
''' </summary>
Public Class ChatLicenceTests
    ''' <summary>
    ''' The licence fact types this lower-case and expects it upper-case both in license.txt and in
    ''' licenser.key.
    ''' </summary>
    Private Const RejectedKey As String = "ABCD-EFGH-IJKL-MNOP"

    ''' <summary>The start-up steps and the main window; dispose it with CloseMainWindow, which
    ''' also clears the abort that disposing the main window sets.</summary>
    Private Sub OpenMainWindow()
        ' Any message box raised while the program starts is answered with OK, so the test thread
        ' never blocks; the watcher stops at End Using.
        Using d As New Dialogs("OK")
            StartUpSteps()
            FormMain = New frmMain
            FormMain.Show()
        End Using
    End Sub

    Private Sub CloseMainWindow()
        ' A fact may leave the chat open, so it is closed before the main window; disposing the
        ' main window sets abort, which the next line clears.
        If chat IsNot Nothing Then chat.Close()
        FormMain.Dispose()
        FormMain = Nothing
        abort = False
    End Sub

    Private Function ReadShared(ByVal file As String) As String
        ' FileShare.ReadWrite lets this open succeed while another handle still writes the file,
        ' as the chat log can be: it is read before logging is switched off.
        Using s As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(s)
            Return r.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub ChatBoxOpensTheChatWhereOwnerAndWebUsersTalkAndIdleUsersDrop()
        OpenMainWindow()
        Try
            FormMain.CheckBoxChat.Checked = True
            Assert.True(chat.Visible)
            chat.CheckBoxChatLog.Checked = True
            ' The timer step before the log's first line must not stop the timer.
            frmChat.TimerUsers_Elapsed(Nothing, Nothing)
            Assert.True(frmChat.TimerUsers.Enabled)

            frmChat.OnChatEntry("webuser", "hello owner")
            frmChat.TextBoxChat.Text = "hi web"
            chat.ButtonSend.PerformClick()
            Dim text As String = frmChat.getChatText()
            Assert.Contains("webuser: hello owner", text)
            Assert.Contains("Owner: hi web", text)
            Assert.Contains("webuser", frmChat.ListBoxUsers.Items.Cast(Of String))

            ' webuser's last entry 20 s ago: the timer step drops it, the owner stays.
            Dim idle As New frmChat.ChatUserEntry
            idle.user = "webuser"
            ' The entry's last activity is set 20000 ms before now, so the timer step treats
            ' webuser as idle.
            idle.tick = Environment.TickCount - 20000
            ' The existing entry is found by name and removed before the aged one is added, so
            ' webuser is listed once with the old tick.
            frmChat.users.Remove(frmChat.users.Cast(Of frmChat.ChatUserEntry).First(Function(u) u.user = "webuser"))
            frmChat.users.Add(idle)
            frmChat.TimerUsers_Elapsed(Nothing, Nothing)
            Assert.DoesNotContain("webuser", frmChat.ListBoxUsers.Items.Cast(Of String))
            Assert.Contains("Owner", frmChat.ListBoxUsers.Items.Cast(Of String))
            Dim log As String = ReadShared(configdir() & "\chatlog.txt")
            Assert.Contains("webuser: hello owner", log)
            Assert.Contains("Owner: hi web", log)
            chat.CheckBoxChatLog.Checked = False

            ' The window's own timer drops an idle user while another web user keeps sending from
            ' the server's thread; the list box is changed on the window's thread only, and the
            ' debug file shows no error of the timer or the entries.
            Dim debuglog As String = configdir() & "/debug.log"
            ' Deleting the file first means the assertions below only see lines from this part of
            ' the run.
            If File.Exists(debuglog) Then File.Delete(debuglog)
            FormMain.CheckBoxDebug.Checked = True
            frmChat.OnChatEntry("sleeper", "zzz")
            ' The same entry is reused, and its tick is still 20 s in the past.
            idle.user = "sleeper"
            frmChat.users.Remove(frmChat.users.Cast(Of frmChat.ChatUserEntry).First(Function(u) u.user = "sleeper"))
            frmChat.users.Add(idle)
            Dim chatting As Boolean = True
            ' OnChatEntry with empty text, called in a loop off the window's thread, keeps chatter
            ' active the whole time.
            Dim web As New Thread(Sub()
                                      While chatting
                                          frmChat.OnChatEntry("chatter", "")
                                      End While
                                  End Sub)
            Dim crosscheck As Boolean = Control.CheckForIllegalCrossThreadCalls
            ' With this on, any change to the list box made from the web thread throws; the
            ' previous value is restored in Finally.
            Control.CheckForIllegalCrossThreadCalls = True
            Try
                web.Start()
                ' WaitUntil pumps window messages meanwhile, so work handed to the window's thread
                ' runs; the timer gets up to 12000 ms to drop sleeper.
                Assert.True(WaitUntil(Function() Not frmChat.ListBoxUsers.Items.Contains("sleeper"), 12000))
            Finally
                chatting = False
                ' Join comes before the flag is restored, so no OnChatEntry call is still running
                ' under the changed setting.
                web.Join()
                Control.CheckForIllegalCrossThreadCalls = crosscheck
                FormMain.CheckBoxDebug.Checked = False
            End Try
            Assert.True(frmChat.TimerUsers.Enabled)
            Assert.Contains("chatter", frmChat.ListBoxUsers.Items.Cast(Of String))
            ' If nothing was logged the file may not exist, and an empty text then passes both
            ' checks.
            Dim debugtext As String = If(File.Exists(debuglog), File.ReadAllText(debuglog), "")
            Assert.DoesNotContain("chat timer", debugtext)
            Assert.DoesNotContain("error in checkuser", debugtext)

            chat.Close()
            ' Lets the close's queued messages run before the checkbox and chat are checked.
            Application.DoEvents()
            Assert.False(FormMain.CheckBoxChat.Checked)
            Assert.Null(chat)
        Finally
            CloseMainWindow()
            File.Delete(configdir() & "\chatlog.txt")
            File.Delete(configdir() & "/debug.log")
        End Try
    End Sub

    <Fact>
    Public Sub ReopenedChatShowsEachEntryOnceWhereTheWindowWasLeft()
        OpenMainWindow()
        Try
            FormMain.CheckBoxChat.Checked = True
            ' The window is moved, then closed and reopened through the checkbox; it must come
            ' back at 50 and 60.
            chat.Top = 50
            chat.Left = 60
            FormMain.CheckBoxChat.Checked = False
            FormMain.CheckBoxChat.Checked = True
            ' Split gives one more part than there are matches: one login line gives 2 parts, and
            ' 2 - 1 = 1.
            Assert.Equal(1, Split(frmChat.LabelChat.Text, "Owner: logged in").Length - 1)
            Assert.Equal(50, chat.Top)
            Assert.Equal(60, chat.Left)
        Finally
            CloseMainWindow()
        End Try
    End Sub

    <Fact>
    Public Sub ProgramEndsCleanlyWithTheChatOpen()
        OpenMainWindow()
        Dim failure As Exception = Nothing
        Try
            FormMain.CheckBoxChat.Checked = True
            ' Holds the window, because chat may be cleared once the main window closes.
            Dim open As frmChat = chat
            Using d As New Dialogs("OK")
                FormMain.Close()
            End Using
            ' At the end the finalizer thread finalizes the chat window left open.
            Dim finalizer As New Thread(Sub()
                                            Try
                                                ' Calls Component's protected Finalize on the open
                                                ' window from another thread, as the finalizer
                                                ' thread would at exit; any exception, wrapped by
                                                ' reflection, is kept in failure.
                                                GetType(ComponentModel.Component).GetMethod("Finalize", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(open, Nothing)
                                            Catch ex As Exception
                                                failure = ex
                                            End Try
                                        End Sub)
            finalizer.Start()
            finalizer.Join()
        Finally
            CloseMainWindow()
        End Try
        ' Asserted after Finally, so the main window is cleaned up even when this check fails.
        Assert.Null(failure)
    End Sub

    <Fact>
    Public Sub LicenceDialogSendsToNoServerAndSavesAKeyTheNextStartKeepsAsDemo()
        OpenMainWindow()
        Dim lic As New license
        Try
            Using d As New Dialogs("OK")
                lic.Show()
                lic.TextBoxUsername.Text = "John Smith"
                lic.TextBoxEmail.Text = "john@mail.test"
                lic.TextBoxLicense.Text = RejectedKey.ToLower
                ' Runs the fields' validation before the buttons are pressed.
                lic.ValidateChildren()
                lic.ButtonSendRequest.PerformClick()
                Assert.True(d.WaitFor("Request not sent"))
                lic.ButtonSave.PerformClick()
                Assert.True(d.WaitFor("License written"))
            End Using
            Assert.Contains("License Key = " & RejectedKey, File.ReadAllText(configdir() & "\license.txt"))

            ' The next start: RunApplication's licence steps.
            licenser.gepos()
            Assert.Equal(RejectedKey, licenser.key)
            licenser.calcpos2()
            Assert.Equal("DEMO", licenser.get_key())
        Finally
            lic.Dispose()
            CloseMainWindow()
            File.Delete(configdir() & "\license.txt")
            ' Clears the key so later facts do not start with this one.
            licenser.key = ""
        End Try
    End Sub

    <Fact>
    Public Sub LicenceDialogRejectsNameEmailAndKeyAsTheFormChecksThem()
        UseOwnConfigFolder()
        ' Put back at the end, since the dialog's steps may change config.
        Dim saved As frmMain.configstruc = config
        Using d As New Dialogs("OK"), lic As New license
            lic.Show()
            lic.TextBoxLicense.Text = RejectedKey
            lic.TextBoxEmail.Text = "john@mail.test"
            ' A single word, a name ending in a digit, and an empty name must each raise a "Your
            ' Name" box, three in all.
            For Each name As String In {"John", "John Smith2", ""}
                lic.TextBoxUsername.Text = name
                lic.ButtonSave.PerformClick()
            Next
            lic.TextBoxUsername.Text = "John Smith"
            ' An address without @ must raise exactly one "Email address" box.
            lic.TextBoxEmail.Text = "john.mail.test"
            lic.ButtonSave.PerformClick()
            lic.TextBoxEmail.Text = "john@mail.test"
            ' The groups are separated by spaces instead of dashes.
            lic.TextBoxLicense.Text = "ABCD EFGH IJKL MNOP"
            lic.ButtonSave.PerformClick()
            Assert.True(d.WaitFor("License not valid"))
            Assert.Equal(3, d.Seen.Where(Function(s) s.StartsWith("Your Name|")).Count)
            Assert.Single(d.Seen.Where(Function(s) s.StartsWith("Email address|")))
            ' None of the rejected saves may have written the file.
            Assert.False(File.Exists(configdir() & "\license.txt"))
        End Using
        config = saved
    End Sub

    <Fact>
    Public Sub CameraLicencesAreSavedAndARejectedOneAddsNoCamera()
        UseOwnConfigFolder()
        Try
            Using cl As New camlicense
                cl.Show()
                cl.TextBoxCamLic.Text = "Camera License = " & RejectedKey & "-QRST" & vbNewLine & "----" & vbNewLine
                ' Setting Text in code clears Modified, so it is set again here for the save step
                ' to see the edit.
                cl.TextBoxCamLic.Modified = True
                cl.ButtonSave.PerformClick()
            End Using
            Assert.StartsWith("Camera License = " & RejectedKey & "-QRST", File.ReadAllText(configdir() & "\camlicense.txt"))

            ' The next start, with the holder read from license.txt (calcpos left out, so the camera
            ' key check itself runs): the rejected key adds nothing to the one camera.
            Using lic As New license
                ' Writes the holder and key into license.txt, so gepos reads them.
                lic.write_license("John Smith", RejectedKey)
            End Using
            licenser.gepos()
            Using d As New Dialogs("OK")
                ' The rejected camera key adds nothing, so only the single base camera is counted.
                Assert.Equal(1, licenser.check_cam_licenses())
            End Using
        Finally
            File.Delete(configdir() & "\camlicense.txt")
            File.Delete(configdir() & "\license.txt")
            ' Runs gepos again after the files are gone, so licenser reads its state afresh
            ' instead of keeping this fact's holder.
            licenser.gepos()
        End Try
    End Sub
End Class

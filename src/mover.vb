Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Threading

Imports System.Runtime.InteropServices
Imports System.Math


''' <summary>
''' Drives one pan/tilt head of type "T", "C" or "L". Requests go into movequeue and are run by the
''' WorkToDo thread. vcpos and hcpos track the command position, and vpos and hpos track the screen
''' position.
''' </summary>
Public Class mover
    Private WithEvents movetimer As Timers.Timer
    Private debugactive As Boolean 'true when debugging this lib
    Public ismoving As Boolean
    Public lastmoving As Integer
    Private hDevice As Integer
    Private inDevice As String 'camera device for alt + cd
    Private tDevice As String  'cameratype=T if tiltpan device, =C if camera device
    Public minstep As Integer
    Private Shared stepdelay As Integer
    Private Shared laststep As Integer
    Private DelayIsMoving As Integer 'determine how much longer we think the LC is moving after a move call
    ''' <summary>
    ''' workerrunning: true if the worker thread is running
    ''' </summary>
    Private workerRunning As Boolean = False

    Private CamControl As CamControl

    ' Move queue
    Public movequeue As MoveQueueClass
    Private doMoveQueue As MoveQueueClass 'internal queued movenumbers (wait for domove value
    Private doMyMoveQueue As MoveQueueClass 'internal queued movenumbers (only used in domove
    Private ReadOnly doMoveLock As New Object 'held by the DoMove thread driving the head
    Private moverabort As Boolean = False 'cancel the active workers
    Private Worker As System.Threading.Thread

    ' Position variables
    Public vpos As Integer 'verticle pos (0 to screen height)
    Public hpos As Integer 'horz pos (0 to screen width)
    Public zpos As Double 'zoom pos (0 to screen zoomlevel); 0 is lowest zoom, 100 is highest zoom
    Private vcpos As Integer 'verticle command pos (vmin..vmax)
    Private hcpos As Integer 'horz command pos (hmin..hmax)
    Public vmin As Integer 'minimale vertical cmd value (-100 < vmin < 0)
    Public vmax As Integer 'max vertical cmd value (100 > vmax > 0)
    Public hmin As Integer  'min horizontal cmd value (-100 < hmin < 0)
    Public hmax As Integer 'max horizontal cmd value (100 > hmax > 0)
    Private logihmin As Integer = -100
    Private logihmax As Integer = 100
    Private logivmin As Integer = -100
    Private logivmax As Integer = 100
    Private logiminstep As Integer = 5
    Private limohmin As Integer = -70
    Private limohmax As Integer = 70
    Private limovmin As Integer = -30
    Private limovmax As Integer = 30
    Private limominstep As Integer = 10

    ''' <summary>
    ''' The following maps device values to property values
    ''' </summary>
    Public hminv As Integer = -100 'homing logi values
    Public HorizontalMaxValue As Integer = 100
    Public vminv As Integer = -100
    Public VerticalMaxValue As Integer = 100   'between -100 and 100
    ''' <summary>
    ''' Computed once at construction: 100 - (-100) = 200. Changing HorizontalMaxValue or hminv
    ''' later does not update it.
    ''' </summary>
    Public WidthValue As Integer = HorizontalMaxValue - hminv
    Public HeightValue As Integer = VerticalMaxValue - vminv
    Public alternativeHoming As Boolean = False
    Private fvcxnr As Integer = -1
    Private camname As String = ""

    ' Various
    Public active As Boolean
    Public invertleftright As Boolean = False
    Public invertupdown As Boolean = False
    Private workerassigned As Boolean
    Private thisspherename As String

    ' Movestruc: contains the actual move + stepsize
    Public Structure movestruc
        Dim move As String     'pan-x or tilt-x
        Dim stepsize As Integer     'stepsize
    End Structure

    ''' <summary>
    ''' myfvcxnr must be a valid index into globals.fvcx. The device is not opened here.
    ''' </summary>
    Public Sub New(ByVal myfvcxnr As Integer, ByVal debugflag As Boolean)
        ' Most of the commands are send via teh videoCapX (fvcx) object
        debugactive = debugflag
        fvcxnr = myfvcxnr
        camname = globals.fvcx(fvcxnr).camName

        CamControl = New CamControl()

        'Construct the movequeue which contains the movecommon queue 
        active = False          ' might change device to device
        ismoving = False        ' most of the commands, are quick and need wait

        ' assign depending on camtype, the current (logitech, trapo, or other)
        ' determine if worker assigned
        workerassigned = False

        'build a player queue for moves that cannot be executed
        movequeue = New MoveQueueClass
        doMoveQueue = New MoveQueueClass
        doMyMoveQueue = New MoveQueueClass

    End Sub

    Public Sub setAlternativeHoming(ByVal ah As Boolean)
        alternativeHoming = ah
    End Sub

    ''' <summary>
    ''' A successful OpenTiltPanDevice overwrites these limits, so call this afterwards.
    ''' </summary>
    Public Sub setboundaries(ByVal xmin As Integer, ByVal xmax As Integer, ByVal ymin As Integer, ByVal ymax As Integer)
        ' set property move boundaries
        vmin = ymin
        vmax = ymax
        hmin = xmin
        hmax = xmax
    End Sub

    Public Function getSphereName() As String
        ' return the selected sphere name
        getSphereName = thisspherename
    End Function

    ''' <summary>
    ''' Only for Logitech is the device busy state added to ismoving.
    ''' </summary>
    Public Function moving() As Boolean
        ' return true if the camera mover is still moving
        ' Busy value for Logitech is -1, for Trapo Camera is 1 and 8
        If tDevice = "L" Then
            moving = CamControl.LSBusy(hDevice) > 0 Or ismoving
        Else
            moving = ismoving
        End If

    End Function

    ''' <summary>
    ''' Depends on inDevice stored by OpenTiltPanDevice. CloseDevice clears active and nothing here
    ''' sets it again, so MyMoveSphere ignores moves until active is set again.
    ''' </summary>
    Public Sub TpReOpen()

        ' the TPOpen call have activated SM on the device, but it does not close properly
        ' when calling the function again, it returns an unable to open com port
        ' therefore close and reopen the device when using TPOpen to provoke an IF command
        CloseDevice()
        hDevice = CamControl.TPOpen(inDevice)
    End Sub
    ''' <summary>
    ''' Closes an open device first. Only a handle above 0 counts as opened. Limits, minstep and
    ''' DelayIsMoving are then set per type, and the worker thread is created but not started.
    ''' </summary>
    Public Sub OpenTiltPanDevice(ByVal device As String, ByVal camtype As String)
        ' Open the device, store the handle
        'get the handle of the comm port
        If active Then
            CloseDevice()
        End If
        tDevice = camtype
        inDevice = device 'keep the name in case we need to close and reopen it

        Select Case tDevice
            Case "T"
                'Open trapo device
                hDevice = CamControl.TPOpen(inDevice)
                If hDevice > 0 Then
                    'create the timer
                    movetimer = New System.Timers.Timer
                    movetimer.AutoReset = True
                    movetimer.Interval = 30000
                    movetimer.Start()

                End If
            Case "C", "L"
                'try opening a logitech device, or a camvista,
                hDevice = CamControl.OpenDevice(device)
        End Select
        ' if hdevice > 0 then the device opened, else operation failed
        If hDevice > 0 Then
            active = True
            ismoving = False
            lastmoving = System.Environment.TickCount
            Select Case camtype
                Case "C" 'camvista
                    vmin = limovmin
                    vmax = limovmax
                    hmin = limohmin
                    hmax = limohmax
                    minstep = limominstep
                    DelayIsMoving = 7500
                Case "L", "T"
                    vmin = logivmin
                    vmax = logivmax
                    hmin = logihmin
                    hmax = logihmax
                    minstep = logiminstep
                    DelayIsMoving = 5000
            End Select
            ' Created here, but started only by start_mover.
            Worker = New System.Threading.Thread(AddressOf WorkToDo)
            Worker.Name = "mover WorkToDo " & camname
        Else
            utils.WarningServerLog = "Opening Tilt/Pan Device for " & camname & " failed"
            If debugactive Then
                globals.logger.write("Opening Tilt/Pan Device for " & camname & " failed")
            End If
        End If

    End Sub

    Private Shared minstepdelay As Integer = 200

    Private tparrowup As Byte = 1
    Private tparrowdown As Byte = 2
    Private tparrowleft As Byte = 4
    Private tparrowright As Byte = 8
    Private timercounter As Integer = 10

    Public Shared Event MoveSphere(ByVal data As String, ByVal stepsize As Integer)

    ''' <summary>
    ''' Does nothing while the device is not active. The move is queued and then drained at once on
    ''' the same thread, so callers return only after the device calls finish.
    ''' </summary>
    Private Sub MyMoveSphere(ByVal direction As String, ByVal stepsize As Integer)
        ' Calls the internal MoveSphere BANG command
        ' this is run under the worker thread.
        If active Then
            Dim mm As movestruc
            mm.move = direction
            mm.stepsize = stepsize

            'queue the command
            Monitor.Enter(doMyMoveQueue)
            Try
                doMyMoveQueue.Enqueue(mm)
            Finally
                Monitor.Exit(doMyMoveQueue)
            End Try

            DoMyMoveSphere()
        End If

    End Sub
    ''' <summary>
    ''' Drains doMyMoveQueue on the calling thread. When a step would pass a limit it is shrunk by
    ''' minstep until it fits; once it drops below minstep nothing is sent. Example: vcpos 90, vmax
    ''' 100, up 25, minstep 5: 25, 20 and 15 fail, 10 is sent and vcpos becomes 100.
    ''' </summary>
    Private Sub DoMyMoveSphere()
        Dim mdirection As String
        Dim mstepsize As Integer
        ' This 5 s busy budget is shared by all entries drained in one call and is not reset per
        ' entry.
        Dim timeout As Integer = 5000
        Dim mm As movestruc
        Dim thishomethread As Thread

        Try
            While doMyMoveQueue.Count > 0 AndAlso Not moverabort

                'prepare move struc for move/zoom/home
                Monitor.Enter(doMyMoveQueue)
                Try
                    mm = doMyMoveQueue.Dequeue
                Finally
                    Monitor.Exit(doMyMoveQueue)
                End Try

                mdirection = mm.move
                mstepsize = mm.stepsize
                If tDevice = "L" Then
                    While CamControl.LSBusy(hDevice) > 0 And timeout > 0 AndAlso Not moverabort
                        Thread.Sleep(100)
                        timeout -= 100
                    End While
                End If

                utils.UpdateServerLog = camname & " move " & mm.move
                ' The movequeue lock is held for the whole device move, so WorkToDo cannot dequeue
                ' the next request while a DoMove thread is moving the head.
                Monitor.Enter(movequeue)
                Try
                    Select Case mdirection
                        Case "up"
                            While mstepsize >= minstep
                                If (vcpos + mstepsize <= vmax) Then
                                    If invertupdown Then
                                        MoveDown(mstepsize)
                                    Else
                                        MoveUp(mstepsize)
                                    End If
                                    vcpos += mstepsize
                                    ' Logitech: vmax - vmin is 200, so vpos equals vcpos. Camvista: vcpos 10 gives
                                    ' 10 * 200 / 60 = 33.3, stored as 33.
                                    vpos = vcpos * WidthValue / (vmax - vmin)
                                    Exit While
                                End If
                                mstepsize -= minstep
                            End While

                        Case "down"
                            While mstepsize >= minstep
                                If (vcpos - mstepsize >= vmin) Then
                                    If invertupdown Then
                                        MoveUp(mstepsize)
                                    Else
                                        MoveDown(mstepsize)
                                    End If
                                    vcpos -= mstepsize
                                    vpos = vcpos * WidthValue / (vmax - vmin)
                                    Exit While
                                End If
                                mstepsize -= minstep
                            End While
                        Case "left"
                            While mstepsize >= minstep
                                If (hcpos - mstepsize >= hmin) Then
                                    If invertleftright Then
                                        MoveRight(mstepsize)
                                    Else
                                        MoveLeft(mstepsize)
                                    End If
                                    hcpos -= mstepsize
                                    ' Camvista example: hcpos -35 gives -35 * 200 / 140 = -50.
                                    hpos = hcpos * HeightValue / (hmax - hmin)
                                    Exit While
                                End If
                                mstepsize -= minstep
                            End While
                        Case "right"
                            While mstepsize >= minstep
                                If (hcpos + mstepsize <= hmax) Then
                                    If invertleftright Then
                                        MoveLeft(mstepsize)
                                    Else
                                        MoveRight(mstepsize)
                                    End If
                                    hcpos += mstepsize
                                    hpos = hcpos * HeightValue / (hmax - hmin)
                                    Exit While
                                End If
                                mstepsize -= minstep
                            End While

                        Case "home"
                            ' Drives down and right by the current offset plus the full range,
                            ' then back up by vmax and left by hmax, and takes the result as
                            ' origin without reading the device.
                            If alternativeHoming Then
                                MoveDown(vmax + vcpos)
                                MoveDown(vmax)
                                MoveRight(hmax - hcpos)
                                MoveRight(hmax)
                                MoveUp(vmax)
                                MoveLeft(hmax)

                                hpos = 0
                                vpos = 0
                                hcpos = 0
                                vcpos = 0
                            Else
                                ' Homing runs on its own thread, so this returns before the head
                                ' arrives; MoveHome zeroes the positions only when it is done.
                                thishomethread = New Thread(AddressOf MoveHome)
                                thishomethread.Name = "MoveHome " & camname
                                thishomethread.Start()
                            End If

                        Case "zoom"
                            Zoom(mstepsize)
                        Case "zoom_internal"
                            zoom_internal(mstepsize)
                    End Select
                Finally
                    Monitor.Exit(movequeue)
                End Try
            End While
            ' Drops entries still queued when moverabort ended the loop; a move another thread
            ' queued meanwhile is left for its own drain.
            If moverabort Then doMyMoveQueue.Clear()

        Catch ex As Exception
            If globals.debugactive Then
                globals.logger.write(camname & " doMyMove Error: " & ex.Message)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Replaces the handle without closing the old one and without changing tDevice or active.
    ''' </summary>
    Public Sub setDevice(ByVal device As Integer, ByVal camnr As Integer)
        hDevice = device
    End Sub

    ''' <summary>
    ''' moverabort is cleared first because WorkToDo exits at once while it is set. Worker is
    ''' created only by a successful OpenTiltPanDevice, and a .NET thread can be started only once,
    ''' so each start needs a fresh open.
    ''' </summary>
    Public Sub start_mover()
        'start the worker
        moverabort = False 'reset at startup
        Worker.Start()
        active = True
        ismoving = False
    End Sub
    ''' <summary>
    ''' Does not wait for the worker. The loops in WorkToDo, DoMove and DoMyMoveSphere stop at their
    ''' next check of moverabort.
    ''' </summary>
    Public Sub stop_mover()
        ' kill the worker gui
        workerRunning = False
        moverabort = True
        ismoving = False
    End Sub
    ''' <summary>
    ''' For trapo the timer is stopped before relax and close. Errors are only logged, and active is
    ''' cleared either way.
    ''' </summary>
    Public Sub CloseDevice()
        Try
            Select Case tDevice
                Case "T"
                    If movetimer IsNot Nothing AndAlso movetimer.Enabled Then
                        movetimer.Stop()
                    End If
                    CamControl.TPRelax(hDevice)
                    CamControl.TPClose(hDevice)
                Case Else
                    '"L", "C"
                    CamControl.CloseDevice(hDevice)
            End Select
        Catch ex As Exception
            If debugactive Then
                globals.logger.write("mover.CloseDevice Error: " & ex.Message)
            End If
        End Try

        active = False
    End Sub

    ''' <summary>
    ''' Consumer loop for movequeue, started by start_mover. It ends when globals.abort, stop_mover
    ''' or moverabort is set. Each entry must be at least two characters long for Substring(0, 2).
    ''' </summary>
    Public Sub WorkToDo()
        ' Executes the move/tiltpan queue
        Dim thismove As movestruc
        Dim stmovesub() As String = {"", ""}
        workerRunning = True
        While Not globals.abort And workerRunning AndAlso Not moverabort
            If active And movequeue.Count > 0 Then
                ' check if there is something in the movequeue
                Monitor.Enter(movequeue)
                Try
                    thismove = movequeue.Dequeue
                    ' For pos- entries ismoving stays set here; DoMove clears it once its queue is
                    ' empty.
                    ismoving = True
                Finally
                    Monitor.Exit(movequeue)
                End Try

                Select Case thismove.move.Substring(0, 2)
                    Case "le", "up", "do", "ri"
                        'separate tilt or pan value
                        stmovesub = thismove.move.Split("-")
                        If stmovesub.Length > 1 Then
                            If stmovesub(1).IndexOf(",") < 0 Then
                                'alterate stepsize
                                thismove.stepsize = thismove.stepsize * CInt(stmovesub(1))
                            End If
                        End If
                        ' A direction is only sent when the head is not already at that limit.
                        If stmovesub(0).IndexOf("left") > -1 And hcpos > hmin Then
                            MyMoveSphere("left", thismove.stepsize)
                        ElseIf stmovesub(0).IndexOf("right") > -1 And hcpos < hmax Then
                            MyMoveSphere("right", thismove.stepsize)
                        ElseIf stmovesub(0).IndexOf("up") > -1 And vcpos < vmax Then
                            MyMoveSphere("up", thismove.stepsize)
                        ElseIf stmovesub(0).IndexOf("down") > -1 And vcpos > vmin Then
                            MyMoveSphere("down", thismove.stepsize)
                        End If
                        If debugactive Then
                            globals.logger.write(camname & " movetimer " & stmovesub(0) & " " & Str(movequeue.Count))
                        End If
                        ismoving = False
                        lastmoving = System.Environment.TickCount

                    Case Else
                        ' The "po", "ho" and "zo" prefixes land here. "zoom_internal" must be
                        ' tested before "zoom", because it contains "zoom".
                        If thismove.move.IndexOf("home") > -1 Then
                            MyMoveSphere("home", thismove.stepsize)
                            ismoving = False
                            lastmoving = System.Environment.TickCount
                        ElseIf thismove.move.IndexOf("zoom_internal") > -1 Then
                            MyMoveSphere("zoom_internal", thismove.stepsize)
                            ismoving = False
                            lastmoving = System.Environment.TickCount
                        ElseIf thismove.move.IndexOf("zoom") > -1 Then
                            MyMoveSphere("zoom", thismove.stepsize)
                            ismoving = False
                            lastmoving = System.Environment.TickCount
                        ElseIf thismove.move.IndexOf("pos-") > -1 Then
                            If globals.debugactive Then
                                globals.logger.write(camname & " DoMove Queue: " & thismove.move)
                            End If

                            'Domove signals that we need to do a full domove
                            'indexmove refers to index we assigned to the DoMove
                            Monitor.Enter(doMoveQueue)
                            Try
                                doMoveQueue.Enqueue(thismove.move)
                            Finally
                                Monitor.Exit(doMoveQueue)
                            End Try
                            Dim thisdothread As Thread
                            thisdothread = New Thread(AddressOf DoMove)
                            thisdothread.Name = "DoMove " & camname
                            thisdothread.Start()
                        End If
                End Select
                If debugactive Then
                    globals.logger.write(camname & "  moved")
                End If
            Else
                'idle
                Thread.Sleep(globals.config.ThreadSleepTime)
            End If
        End While
        Monitor.Enter(doMoveQueue)
        Try
            doMoveQueue.Clear()
        Finally
            Monitor.Exit(doMoveQueue)
        End Try

    End Sub

    ''' <summary>
    ''' Parses "pos-a,b[,c]" entries taken from doMoveQueue. Example "pos-120,80": vsteps becomes 4,
    ''' hsteps 8 and zsteps 0, so hvalue is "120", vvalue is "80" and no zoom part is read.
    ''' </summary>
    Public Sub DoMove()
        ' Queue these commands
        Dim mm As movestruc
        Dim moveh As Integer = 0
        Dim movev As Integer = 0
        Dim movez As Integer = 0
        Dim moveponr As Integer = 0
        Dim hsteps, vsteps, zsteps As Integer
        Dim vvalue, hvalue, zvalue As Integer

        ' One DoMove thread drives the head at a time; a later one finds what is left queued.
        Monitor.Enter(doMoveLock)
        Try
            ismoving = True  'track also domove
            While doMoveQueue.Count > 0 AndAlso Not moverabort
                'prepare move struc for move/zoom/home
                Monitor.Enter(doMoveQueue)
                Try
                    mm = doMoveQueue.Dequeue
                Finally
                    Monitor.Exit(doMoveQueue)
                End Try

                'separate TILTPAN-nnn,nnn,nnnn
                moveponr = mm.move.IndexOf("pos-")
                vsteps = 0
                zsteps = 0
                moveh = 5
                movev = 0
                movez = 0
                zvalue = 0

                vsteps = mm.move.IndexOf("-", moveponr) + 1
                hsteps = mm.move.IndexOf(",", vsteps) + 1
                zsteps = mm.move.IndexOf(",", hsteps + 1) + 1
                Try
                    hvalue = mm.move.Substring(vsteps, hsteps - vsteps - 1)
                    vvalue = mm.move.Substring(hsteps, If(zsteps > 1, zsteps - hsteps - 1, mm.move.Length - hsteps))
                    If zsteps > 1 Then
                        zvalue = mm.move.Substring(zsteps, mm.move.Length - zsteps)
                    End If
                Catch ex As Exception
                    ' A parse failure is only logged; a position value that failed keeps its
                    ' previous content, 0 on the first entry, a zoom part 0, and the move below
                    ' still runs.
                    If debugactive Then
                        globals.logger.write(camname & " position error " & mm.move & " " & ex.Message & ex.StackTrace & ex.Source)
                    End If
                End Try

                ' Scale the position values into steps within vmin..vmax and hmin..hmax
                vsteps = CInt(vvalue / HeightValue * (vmax - vmin))
                hsteps = CInt(hvalue / WidthValue * (hmax - hmin))

                ' Clamp so device commands never target beyond the range set on open or by
                ' setboundaries. A target of exactly 0,0 is sent as a home request instead of a
                ' move.
                If vsteps < vmin Then vsteps = vmin
                If vsteps > vmax Then vsteps = vmax
                If hsteps < hmin Then hsteps = hmin
                If hsteps > hmax Then hsteps = hmax
                'All values should be wihjin min..max ranges
                If vsteps = 0 And hsteps = 0 Then
                    'device home
                    MyMoveSphere("home", 0)
                Else
                    Select Case tDevice
                        ' Determine which branch you are going into here depending on camtype
                        Case "C" 'camvista
                            'in case of LM Move commands
                            dolimomove(vsteps, hsteps)
                        Case "L" 'logitech
                            dologimove(vsteps, hsteps)
                        Case "T" 'Trapo
                            CamControl.TPSetLEDsB(hDevice, 2)
                            dotrapomove(vsteps, hsteps)
                            CamControl.TPSetLEDsB(hDevice, 0)
                    End Select
                End If
                ' Only a non-zero zoom part is applied, so zoom level 0 cannot be requested
                ' through a pos- entry.
                If zvalue <> 0 Then
                    ' now execute the zoom command if not 0
                    Zoom(zvalue)
                End If
            End While
            lastmoving = System.Environment.TickCount
            ismoving = False 'track also domove
        Catch ex As Exception
            ismoving = False
            If globals.debugactive Then
                globals.logger.write(camname & " DoMove Error: " & ex.Message)
            End If
        Finally
            Monitor.Exit(doMoveLock)
        End Try
    End Sub


    ''' <summary>
    ''' Rounds to multiples of 10 with Math.Round's banker's rounding: 25 becomes 20 and 35 becomes
    ''' 40. LMMovePan and LMMoveTilt get absolute positions, not steps.
    ''' </summary>
    Public Sub dolimomove(ByVal vc As Integer, ByVal hc As Integer)
        ' hc: horizontal command position
        ' vc: vertical command position
        ' On the camvista hc were lowered as the LM commands were unreliable (could not get back to 0
        hc = Math.Round(hc / 10) * 10
        vc = Math.Round(vc / 10) * 10
        If hc <> hcpos Then
            Dim hcinv As Integer = hc
            If invertleftright Then
                hcinv = 0 - hc
            End If
            CamControl.LMMovePan(hDevice, hcinv)
            hcpos = hc
            ' Example: hc 70 gives 70 * 200 / 140 = 100.
            hpos = hc * WidthValue / (hmax - hmin)
        End If
        If vc <> vcpos Then
            Dim vcinv As Integer = vc
            If invertupdown Then
                vcinv = 0 - vc
            End If
            CamControl.LMMoveTilt(hDevice, vcinv)
            vcpos = vc
            vpos = vc * HeightValue / (vmax - vmin)
        End If

    End Sub
    ''' <summary>
    ''' Splits each distance greedily into steps from 200 down to minstep. With minstep 5, a
    ''' distance of 137 is sent as 135 and the remainder of 2 is dropped. minstep must be above 0,
    ''' or the For with Step 0 never ends. The distance is computed once, because vcpos and hcpos
    ''' change inside DoMyMoveSphere.
    ''' </summary>
    Public Sub dotrapomove(ByVal vc As Integer, ByVal hc As Integer)
        ' hc: horizontal command position
        ' vc: vertical command position

        Dim iremaining As Integer
        Dim istepsize As Integer
        Dim itimeout As Integer = 5000

        If vc > vcpos Then
            ' FM to upper vertical position
            iremaining = vc - vcpos
            For istepsize = 200 To minstep Step -minstep
                Do While iremaining - istepsize >= 0
                    MyMoveSphere("up", istepsize)
                    iremaining = iremaining - istepsize
                Loop
            Next

        ElseIf vc < vcpos Then
            ' TM to lower vertical position
            iremaining = vcpos - vc
            For istepsize = 200 To minstep Step -minstep
                Do While iremaining - istepsize >= 0
                    MyMoveSphere("down", istepsize)
                    iremaining = iremaining - istepsize
                Loop
            Next
        End If
        If hc > hcpos Then
            ' FM to upper horizontal position
            iremaining = hc - hcpos
            For istepsize = 200 To minstep Step -minstep
                Do While iremaining - istepsize >= 0
                    MyMoveSphere("right", istepsize)
                    iremaining = iremaining - istepsize
                Loop
            Next
        ElseIf hc < hcpos Then
            ' TM to lower horizontal position
            iremaining = hcpos - hc
            For istepsize = 200 To minstep Step -minstep
                Do While iremaining - istepsize >= 0
                    MyMoveSphere("left", istepsize)
                    iremaining = iremaining - istepsize
                Loop
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same step split as dotrapomove. After each step it waits on LSBusy with no timeout.
    ''' </summary>
    Public Sub dologimove(ByVal vc As Integer, ByVal hc As Integer)
        ' Execute the move
        ' hc: horizontal position
        ' vc: vertical position
        Dim iremaining As Integer
        Dim istepsize As Integer
        Dim itimeout As Integer = 5000

        If vc > vcpos Then
            iremaining = vc - vcpos
            ' now try some stepsizes for verticle, seek to the min, only first
            ' up actions are tried again, the down action
            For istepsize = 200 To minstep Step -minstep
                Do While iremaining - istepsize >= 0
                    MyMoveSphere("up", istepsize)
                    ' wait until the motor is no longer busy
                    iremaining = iremaining - istepsize
                    While CamControl.LSBusy(hDevice) > 0
                        Thread.Sleep(100)
                    End While
                Loop
            Next

        ElseIf vc < vcpos Then
            iremaining = vcpos - vc
            ' try some stepsizes for verticle
            For istepsize = 200 To minstep Step -minstep
                Do While iremaining - istepsize >= 0
                    MyMoveSphere("down", istepsize)
                    ' wait until the motor is no longer busy
                    iremaining = iremaining - istepsize
                    While CamControl.LSBusy(hDevice) > 0
                        Thread.Sleep(100)
                    End While
                Loop
            Next
        End If
        If hc > hcpos Then
            iremaining = hc - hcpos
            ' try some stepsizes for horizontal
            For istepsize = 200 To minstep Step -minstep
                Do While iremaining - istepsize >= 0
                    MyMoveSphere("right", istepsize)
                    ' wait until the motor is no longer busy
                    iremaining = iremaining - istepsize
                    While CamControl.LSBusy(hDevice) > 0
                        Thread.Sleep(100)
                    End While
                Loop
            Next
        ElseIf hc < hcpos Then
            iremaining = hcpos - hc
            ' try some stepsizes for horizontal
            For istepsize = 200 To minstep Step -minstep
                Do While iremaining - istepsize >= 0
                    MyMoveSphere("left", istepsize)
                    ' wait until the motor is no longer busy, or the mover is aborted
                    iremaining = iremaining - istepsize
                    ' This wait, unlike the three above, also ends when moverabort is set.
                    While CamControl.LSBusy(hDevice) > 0 AndAlso Not moverabort
                        Thread.Sleep(100)
                    End While
                Loop
            Next
        End If
    End Sub
    ''' <summary>
    ''' doMoveQueue is not counted. Str adds a leading blank to positive numbers, so 3 queued gives
    ''' "busy  3".
    ''' </summary>
    Public Function status() As String
        Dim queued As Integer
        ' The movers status. Called during the auto update of the display
        queued = movequeue.Count() + doMyMoveQueue.Count
        If queued > 0 Then
            status = "busy " & Str(queued)
        ElseIf ismoving Then
            status = "busy 0"
        Else
            status = "idle"
        End If

    End Function
    ''' <summary>
    ''' Example: DelayIsMoving 5000 and lastmoving 100000 keep this true until TickCount reaches
    ''' 105000.
    ''' </summary>
    Public Function spheremoving() As Boolean
        ' Used by the mogrify routines, to determine if the LC is once more
        ' service.
        spheremoving = ismoving

        If Not spheremoving AndAlso (movequeue.Count + doMyMoveQueue.Count) > 0 Then
            If debugactive Then
                globals.logger.write("More moves in the queue: " & Trim$(Str(movequeue.Count + doMyMoveQueue.Count)))
            End If
            spheremoving = True
        End If

        If Not spheremoving AndAlso (lastmoving + DelayIsMoving > System.Environment.TickCount) Then
            spheremoving = True
        End If

    End Function

    ''' <summary>
    ''' Example: "Sphere-2" gives spherename "Sphere" and returns the TPdeviceslist entry of the
    ''' second name starting with "Sphere". Returns "" when none matches. The text after the last
    ''' dash must be numeric.
    ''' </summary>
    Public Function getTPDevice(ByVal dispstring As String) As String
        'Get the tilt pan device corresponding to the device string in the display box
        'input: dispstring like that used in the combo box display string for the tilt pan device
        'output: the device name that tilrecord can use for tilt_pan device
        Dim spherename, tpdevice As String
        Dim cursphere, onrsphere As Integer
        Dim i As Integer

        ' Get the selcted device in the combo list
        i = dispstring.LastIndexOf("-") + 1
        onrsphere = CInt(dispstring.Substring(i, dispstring.Length - i))
        spherename = dispstring.Substring(0, i - 1)
        tpdevice = ""
        ' loop through the tilt pan devices
        cursphere = 1
        For i = 0 To globals.TPdevicesnames.Length - 1
            If globals.TPdevicesnames(i).StartsWith(spherename) Then
                If cursphere = onrsphere Then
                    tpdevice = globals.TPdeviceslist(i)
                    Exit For
                Else
                    cursphere += 1
                End If
            End If
        Next
        If debugactive Then
            globals.logger.write("getTPDevice: " & dispstring & " -> " & tpdevice)
        End If

        getTPDevice = tpdevice
    End Function
    ''' <summary>
    ''' The first entry containing tpdevice wins. An error in the loop, including an index past the
    ''' end, is logged and leaves False and -1 unless a match was found before.
    ''' </summary>
    Public Function getSelected(ByVal tpdevice As String, ByRef selected As Integer) As Boolean
        ' Next the selected index into it
        Dim i As Integer = 0
        getSelected = False 'assume not found in the list
        selected = -1
        Try
            For i = 0 To globals.TPdevicescount
                If globals.TPdeviceslist(i).IndexOf(tpdevice) > -1 Then
                    thisspherename = globals.TPdevicesnames(i)
                    selected = i
                    getSelected = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            If globals.debugactive Then
                globals.logger.write(camname & " getSelected Error " & ex.Message & vbCrLf & ex.StackTrace)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Skipped while ismoving is set, so it adds no device calls during a tracked move.
    ''' </summary>
    Public Sub MoverTimer_elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles movetimer.Elapsed
        Dim leds As Byte
        Dim spandtilt As Integer = 0

        leds = 31
        If Not ismoving Then
            spandtilt = CamControl.TPSetLEDsA(hDevice, leds)
            spandtilt = CamControl.TPReadPan(hDevice, spandtilt)
        End If
    End Sub

    ''' <summary>
    ''' Camvista reads the pan and sends an absolute target. Logitech waits up to 5 s for busy to
    ''' clear, then sends a relative step. Trapo reads, adjusts and writes the pan.
    ''' </summary>
    Public Sub MoveLeft(ByVal step_size As Integer)
        Dim vc As Integer = hDevice
        Dim timeout As Integer = 5000
        Dim res, res1 As Integer

        Select Case tDevice

            Case "C" 'camvista

                res = CamControl.LMReadPan(vc)
                res = res - step_size
                res = CamControl.LMMovePan(vc, res)

            Case "L" 'logitech ls
                While CamControl.LSBusy(vc) > 0 And timeout > 0 AndAlso Not moverabort
                    Thread.Sleep(100)
                    timeout -= 100
                End While
                res = CamControl.LSMove(vc, "L", step_size)

            Case "T" 'trapo
                res1 = 0
                ' Arrow bits 1, 2, 4 and 8 do not overlap the duration bits 32, 64 and 128, so the
                ' sum acts as a bitwise OR: left with step 50 gives 4 + 64 = 68.
                res1 = CamControl.TPSetLEDsA(vc, tparrowleft + TPledduration(step_size))
                res1 = CamControl.TPReadPan(vc, res)
                res = res - step_size
                res1 = CamControl.TPMovePan(vc, res)
                If debugactive And res1 = -999 Then
                    globals.logger.write("TPMovePan failed, Device = " & Str(vc) & " pan = " & Str(res))
                End If

        End Select

    End Sub
    Public Sub MoveRight(ByVal step_size As Integer)
        Dim vc As Integer = hDevice
        Dim timeout As Integer = 5000
        Dim res, res1 As Integer

        Select Case tDevice
            Case "C" 'camvista
                res = CamControl.LMReadPan(vc)
                res = res + step_size
                res = CamControl.LMMovePan(vc, res)

            Case "L" 'logitech ls
                While CamControl.LSBusy(vc) > 0 And timeout > 0 AndAlso Not moverabort
                    Thread.Sleep(100)
                    timeout -= 100
                End While
                res = CamControl.LSMove(vc, "R", step_size)
            Case "T" 'trapo
                ' ++++ increase pan
                res1 = 0
                res1 = CamControl.TPSetLEDsA(vc, tparrowright + TPledduration(step_size))
                res1 = CamControl.TPReadPan(vc, res)
                res = res + step_size
                res1 = CamControl.TPMovePan(vc, res)
                If debugactive And res1 = -999 Then
                    globals.logger.write("TPMovePan failed, Device = " & Str(vc) & " pan = " & Str(res))
                End If
        End Select
    End Sub

    Public Sub MoveUp(ByVal step_size As Integer)
        Dim vc As Integer = hDevice
        Dim timeout As Integer = 5000
        Dim res, res1 As Integer

        Select Case tDevice
            Case "C" 'camvista
                res = CamControl.LMReadTilt(vc)
                res = res + step_size
                res = CamControl.LMMoveTilt(vc, res)

            Case "L" 'logitech ls
                While CamControl.LSBusy(vc) > 0 And timeout > 0 AndAlso Not moverabort
                    Thread.Sleep(100)
                    timeout -= 100
                End While
                res = CamControl.LSMove(vc, "U", step_size)
            Case "T" 'trapo
                ' ++++ increase tilt
                res1 = 0
                res1 = CamControl.TPSetLEDsA(vc, tparrowup + TPledduration(step_size))
                res1 = CamControl.TPReadTilt(vc, res)
                res = res + step_size
                res1 = CamControl.TPMoveTilt(vc, res)
                If debugactive And res1 = -999 Then
                    globals.logger.write("TPMoveTilt failed, Device = " & Str(vc) & " pan = " & Str(res))
                End If
        End Select
    End Sub


    Public Sub MoveDown(ByVal step_size As Integer)
        Dim vc As Integer = hDevice
        Dim timeout As Integer = 5000
        Dim res, res1 As Integer

        Select Case tDevice
            Case "C" 'camvista
                res = CamControl.LMReadTilt(vc)
                res = res - step_size
                CamControl.LMMoveTilt(vc, res)

            Case "L" 'logitech ls
                While CamControl.LSBusy(vc) > 0 And timeout > 0 AndAlso Not moverabort
                    Thread.Sleep(100)
                    timeout -= 100
                End While
                res = CamControl.LSMove(vc, "D", step_size)
            Case "T" 'trapo
                res1 = 0
                res1 = CamControl.TPSetLEDsA(vc, tparrowdown + TPledduration(step_size))
                res1 = CamControl.TPReadTilt(vc, res)
                res = res - step_size
                res1 = CamControl.TPMoveTilt(vc, res)
                If debugactive And res1 = -999 Then
                    globals.logger.write("TPMoveTilt failed, Device = " & Str(vc) & " pan = " & Str(res))
                End If

        End Select
    End Sub

    Public Sub MoveHome()
        'HOME index
        Dim vc As Integer = hDevice
        Dim res As Integer = 0
        Dim timeout As Integer = 5000
        Select Case tDevice
            Case "C" 'camvista
                ' check the current position and move to desired location
                res = CamControl.LMMoveHome(vc)

            Case "L" 'logitech ls
                While CamControl.LSBusy(vc) > 0 And timeout > 0 AndAlso Not moverabort
                    Thread.Sleep(100)
                    timeout -= 100
                End While
                ' On abort this returns before homing and leaves the tracked positions as they
                ' were.
                If moverabort Then Exit Sub
                CamControl.LSHome(vc)
                timeout = 5000
                While CamControl.LSBusy(vc) > 0 And timeout > 0 AndAlso Not moverabort
                    Thread.Sleep(100)
                    timeout -= 100
                End While

            Case "T" 'trapo
                res = CamControl.TPSetLEDsB(vc, 255)
                res = CamControl.TPMoveHome(vc)
                res = CamControl.TPSetLEDsB(vc, 0)
        End Select
        'Click on the new home origin the new values will be 0
        hpos = 0
        vpos = 0
        hcpos = 0
        vcpos = 0
    End Sub
    ''' <summary>
    ''' Camvista: Zoomv 0 gives 50, 100 gives 100, and 5 gives 52.5, stored as 52. Logitech: 50 +
    ''' Zoomv, so 100 gives 150. Trapo has no zoom.
    ''' </summary>
    Public Sub zoom_internal(ByVal Zoomv As Integer)
        If globals.debugactive Then
            globals.logger.write(camname & " zoom_driver: " & Str(Zoomv))
        End If

        'use driver zoom values, 0 no zoom, 100 full zoom
        Dim intdevicev As Integer
        Select Case tDevice
            Case "C" 'camvista
                ' Camvista Zoom is between 0..100
                intdevicev = 50 + (Zoomv / 2)
                CamControl.LMMoveZoom(hDevice, intdevicev)
                intdevicev = CamControl.LMReadZoom(hDevice)

            Case "L" 'logitech ls
                'Logitech Zoom 50 .. 200
                intdevicev = 50 + Zoomv
                CamControl.LSZoom(hDevice, intdevicev)
            Case "T" 'trapo
                'Not supported
        End Select
    End Sub

    ''' <summary>
    ''' Zoomv is stored and used as an absolute level 0..100. Trapo skips the device, but the
    ''' display still updates. Example: minzoom 1, maxzoom 4, Zoomv 50 gives 1 + 3 / 100 * 50 = 2.5.
    ''' </summary>
    Public Sub Zoom(ByVal Zoomv As Integer)
        'get the current zoom level and increment/decrement it by Zoomv when negative, decrement
        zpos = Zoomv
        If tDevice <> "T" Then
            zoom_internal(Zoomv)
        End If

        ' convert the Zoomv in a zoomposition and store
        Dim zoomlevel As Double
        zoomlevel = globals.fvcx(fvcxnr).cam_property.minzoom + ((globals.fvcx(fvcxnr).cam_property.maxzoom - globals.fvcx(fvcxnr).cam_property.minzoom) / 100 * Zoomv)
        'now display
        globals.fvcx(fvcxnr).zoomer.zoom = zoomlevel
    End Sub


    ' Camvista functions
    Public Function OrbitBusy(ByVal camnr As Integer) As Boolean
        'return true if the LC is busy
        OrbitBusy = CamControl.LSBusy(hDevice) > 0

    End Function
    Public Function ptzqueuecount() As Integer
        ptzqueuecount = movequeue.Count
    End Function

    ''' <summary>
    ''' Larger steps get lower bits: over 100 gives 0, 61..100 gives 128, 31..60 gives 64, and 30 or
    ''' less gives 32.
    ''' </summary>
    Public Function TPledduration(ByVal step_size As Integer) As Byte
        ' convert the step_size into a led light duration
        If (step_size > 100) Then
            TPledduration = 0
        ElseIf (step_size > 60) Then
            TPledduration = 1 << 7
        ElseIf (step_size > 30) Then
            TPledduration = 1 << 6
        Else
            TPledduration = 1 << 5
        End If
    End Function

End Class

''' <summary>
''' Two first-in, first-out queues of mover.movestruc values built on the non-generic Queue. Each
''' Enqueue overload and the shadowing Dequeue lock SyncRoot around the base call and write to the
''' debug logger when debugactive is set. Dequeue casts back to movestruc, so callers get typed
''' values without casting them.
''' </summary>
Public Class MoveQueueClass
    Inherits Queue


    Sub New()

    End Sub

    ''' <summary>
    ''' Here stepsize is given explicitly; the one-argument overload below queues the move with
    ''' stepsize 0.
    ''' </summary>
    Public Sub Enqueue(ByVal move As String, ByVal stepsize As Integer)
        Dim thismove As mover.movestruc
        Try
            thismove.move = move
            thismove.stepsize = stepsize
            ' Only the base call is locked; logging runs outside the lock, so a slow log write
            ' does not keep other threads off the queue.
            SyncLock SyncRoot
                MyBase.Enqueue(thismove)
            End SyncLock
            If debugactive Then
                logger.write("Enqueued 1 " & move & " " & Str(stepsize))
            End If
        Catch ex As Exception
            If debugactive Then
                logger.write("MoveQueue.Enqueue1: " & ex.Message)
            End If
        End Try

    End Sub

    Public Sub Enqueue(ByVal move As String)
        Dim thismove As mover.movestruc
        Try
            thismove.move = move
            thismove.stepsize = 0
            SyncLock SyncRoot
                MyBase.Enqueue(thismove)
            End SyncLock
            If debugactive Then
                logger.write("Enqueued 2 " & move & " 0")
            End If
        Catch ex As Exception
            If debugactive Then
                logger.write("MoveQueue.Enqueue2: " & ex.Message)
            End If
        End Try
    End Sub

    Public Sub Enqueue(ByVal value As mover.movestruc)
        SyncLock SyncRoot
            MyBase.Enqueue(value)
        End SyncLock
        If debugactive Then
            logger.write("Enqueued 3 " & value.move & " " & Str(value.stepsize))
        End If
    End Sub

    ''' <summary>
    ''' The base Dequeue throws on an empty queue and nothing here catches it, so callers check Count
    ''' first or handle the exception.
    ''' </summary>
    Public Shadows Function Dequeue() As mover.movestruc
        ' Because Dequeue is Shadows, not Overrides, a call through a plain Queue reference runs
        ' the base version, which skips the lock and the logging and returns Object.
        Dim retval As mover.movestruc
        SyncLock SyncRoot
            retval = CType(MyBase.Dequeue(), mover.movestruc)
        End SyncLock
        If debugactive Then
            logger.write("Dequeued " & retval.move & " " & Str(retval.stepsize))
        End If
        Return retval
    End Function

End Class

Public Class DoMoveQueueClass
    Inherits Queue

    Sub New()

    End Sub

    ''' <summary>
    ''' Queues a value with only its move field set.
    ''' </summary>
    Public Sub Enqueue(ByVal camnr As Integer, ByVal move As String)
        Dim thismove As mover.movestruc
        Try
            thismove.move = move
            SyncLock SyncRoot
                MyBase.Enqueue(thismove)
            End SyncLock
            If debugactive Then
                logger.write("Enqueued 1 " & move)
            End If
        Catch ex As Exception
            If debugactive Then
                logger.write("DoMoveQueue.Enqueue1: " & ex.Message)
            End If
        End Try
    End Sub

    Public Sub Enqueue(ByVal value As mover.movestruc)
        SyncLock SyncRoot
            MyBase.Enqueue(value)
        End SyncLock
        If debugactive Then
            logger.write("DoMoveQueue Enqueued 3 " & value.move)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same locking and typed return as MoveQueueClass.Dequeue; on an empty queue the base
    ''' call throws.
    ''' </summary>
    Public Shadows Function Dequeue() As mover.movestruc
        Dim retval As mover.movestruc
        SyncLock SyncRoot
            retval = CType(MyBase.Dequeue(), mover.movestruc)
        End SyncLock
        If debugactive Then
            logger.write("DoMoveQueue Dequeued " & retval.move)
        End If
        Return retval
    End Function

End Class

' Appends timestamped lines to a text file from any thread, opening it on the first write after a
' path is set. A line equal to the last written one within 60 seconds is only counted, and that
' count is written as a summary line before the next written line. In flush mode the file is
' closed after every line and reopened on the next write. Close clears the path, so writing stops
' until LogFile is set again.
Imports System.IO
Public Class Log
    Private logFilePath As String = ""
    Private opened As Boolean = False
    Private writer As StreamWriter
    Private lastline As String
    Private lasttime As Integer
    Private repeated As Integer
    Private repeatedtime As String

    Public Property LogFile() As String
        Get
            Return logFilePath
        End Get
        Set(ByVal Value As String)
            ' Closing first also clears the path, which the next line then replaces, so the next
            ' write opens the new file.
            If Value <> logFilePath And opened Then
                close()
            End If
            logFilePath = Value
        End Set
    End Property

    Public Sub flush()
        writer.Flush()
    End Sub

    Private d As String
    Private flushmode As Boolean

    Public Sub setFlushmode(ByVal flush As Boolean)
        flushmode = flush
    End Sub

    Private notime As Boolean = False
    Private ignorerepeated As Boolean = True

    Public Sub write(ByVal entry As String)
        Try
            ' Threads of timer ticks write at once: the writer and its fields change under one lock.
            SyncLock Me
                If logFilePath > "" Then
                    If abort Then Return
                    If Not opened Then
                        Try
                            writer = New StreamWriter(logFilePath, True)
                            opened = True
                        Catch ex As Exception
                            MsgBox("Could not open file " & logFilePath & " " & ex.Message, MsgBoxStyle.Critical, "Write Failure")
                        End Try
                    End If
                    Dim tick As Integer = Environment.TickCount
                    ' lasttime moves only when a line is written, so repeats are measured from the
                    ' last written copy. For example, if A is written at tick 1000, a repeat at
                    ' 30000 is counted, and a repeat at 70000 is written after the summary line.
                    If (ignorerepeated And tick < lasttime + 60000) And entry = lastline Then
                        repeated += 1
                        repeatedtime = TimeString()
                        Return
                    End If
                    SyncLock writer
                        Try
                            If repeated > 0 Then
                                writer.WriteLine(repeatedtime & " previous line repeated " & Str(repeated) & " times")
                                repeated = 0
                                repeatedtime = ""
                            End If
                            If notime Then
                                writer.WriteLine(entry)
                            Else
                                writer.WriteLine(TimeString() & " " & entry)
                            End If
                            ' Closing after each line puts it on disk at once; setting opened to
                            ' False makes the next write reopen the file in append mode.
                            If flushmode Then
                                writer.Close()
                                opened = False
                            End If
                            lasttime = Environment.TickCount
                            lastline = entry

                        Catch ex As Exception
                            MsgBox("Could not write to file " & logFilePath & " " & ex.Message, MsgBoxStyle.Critical, "Write Failure")
                        End Try
                    End SyncLock
                End If
            End SyncLock
        Catch ex As Exception
        End Try

    End Sub

    Public Sub close()
        SyncLock Me
            Try
                writer.Close()
            Catch
            End Try
            opened = False
            logFilePath = ""
        End SyncLock
    End Sub

    Public Sub New(ByVal dotime As Boolean, ByVal ignoredoubles As Boolean)
        MyBase.New()
        ' Passing dotime as False writes lines without the time prefix; the parameterless
        ' constructor keeps the time prefix and repeat suppression on.
        notime = Not dotime
        ignorerepeated = ignoredoubles
    End Sub

    Public Sub New()
        MyBase.New()

    End Sub


End Class

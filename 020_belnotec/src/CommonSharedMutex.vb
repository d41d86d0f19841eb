Imports System.Threading

Public Class CommonSharedMutex

    ''' <summary>
    ''' Auto-reset event used as a lock: each method takes it with WaitOne and gives it back with
    ''' Set, so changes to the counter and the flag never interleave.
    ''' </summary>
    Private safehandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Signalled while nobody is inside; TryEnter clears it and the Leave that brings the counter
    ''' to zero sets it again.
    ''' </summary>
    Private releasehandle As New ManualResetEvent(True)
    Private mutexcounter As Integer
    Private releasing As Integer

    Public Function TestEnter() As Boolean

        Return (releasing = 0)

    End Function

    Public Function TryEnter() As Boolean

        safehandle.WaitOne()
        If releasing = 1 Then
            safehandle.Set()
            Return False
        End If
        releasehandle.Reset()
        mutexcounter += 1
        safehandle.Set()
        Return True

    End Function

    Public Sub Leave()

        safehandle.WaitOne()
        mutexcounter -= 1
        If mutexcounter = 0 Then
            releasehandle.Set()
        End If
        safehandle.Set()

    End Sub

    ''' <summary>
    ''' Blocks new entries first, then waits for every holder to leave; entries stay refused until
    ''' Reset runs.
    ''' </summary>
    Public Sub ReleaseWait()

        safehandle.WaitOne()
        releasing = 1
        safehandle.Set()

        releasehandle.WaitOne()

    End Sub

    Public Sub Reset()

        safehandle.WaitOne()
        releasing = 0
        safehandle.Set()

    End Sub

End Class

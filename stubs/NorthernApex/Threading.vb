' Replacement of the maker's queue and thread classes: only the members the program calls.
Namespace NorthernApex.Collections
    ' Thread-safe FIFO; WaitDequeue is set while items wait.
    Public Class BlockingQueue(Of T)
        Private ReadOnly mQueue As New Queue(Of T)
        Public ReadOnly Property WaitDequeue As New System.Threading.ManualResetEvent(False)

        ' False when the queue's lock is not had within Timeout_ms.
        Public Function Enqueue(Item As T, Optional Timeout_ms As Integer = -1) As Boolean
            If Not System.Threading.Monitor.TryEnter(mQueue, Timeout_ms) Then Return False
            Try
                mQueue.Enqueue(Item)
                WaitDequeue.Set()
            Finally
                System.Threading.Monitor.Exit(mQueue)
            End Try
            Return True
        End Function

        ' Waits for an item when empty.
        Public Function Dequeue() As T
            Do
                WaitDequeue.WaitOne()
                SyncLock mQueue
                    If mQueue.Count > 0 Then
                        Dequeue = mQueue.Dequeue()
                        If mQueue.Count = 0 Then WaitDequeue.Reset()
                        Exit Do
                    End If
                End SyncLock
            Loop
        End Function

        Public Function IsEmpty() As Boolean
            SyncLock mQueue
                Return mQueue.Count = 0
            End SyncLock
        End Function
    End Class
End Namespace

Namespace NorthernApex.Threading
    ' Runs ThreadMain on a background thread; ThreadMain ends once it sees ShutdownEvent.
    Public MustInherit Class ThreadManager
        Private mThread As System.Threading.Thread
        Protected ReadOnly Property ShutdownEvent As New System.Threading.ManualResetEvent(False)
        Public Overridable ReadOnly Property Name As String

        Public Sub New(Name As String)
            _Name = Name
        End Sub

        Protected MustOverride Sub ThreadMain()

        Public Sub Start()
            ShutdownEvent.Reset()
            mThread = New System.Threading.Thread(AddressOf ThreadMain) With {.IsBackground = True, .Name = Name}
            mThread.Start()
        End Sub

        ' True when the thread ended within Timeout_ms.
        Public Function ShutdownWithWait(Timeout_ms As Integer) As Boolean
            ShutdownEvent.Set()
            Return mThread Is Nothing OrElse mThread.Join(Timeout_ms)
        End Function
    End Class
End Namespace

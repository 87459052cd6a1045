' Stand-in for the maker's RenleTro.Utility.BlockingQueue, which can't be had here:
' a thread-safe queue whose WaitDequeue handle stays signalled while items wait.
Namespace RenleTro.Utility

    Public Class BlockingQueue(Of T)

        Private ReadOnly mItems As New List(Of T)
        Private ReadOnly mItemsWaiting As New System.Threading.ManualResetEvent(False)

        ' Signalled while the queue holds items.
        Public ReadOnly Property WaitDequeue() As System.Threading.WaitHandle
            Get
                Return mItemsWaiting
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                SyncLock mItems
                    Return mItems.Count = 0
                End SyncLock
            End Get
        End Property

        ' Adds the item at the end.
        Public Sub Enqueue(ByVal Item As T)
            Enqueue(Item, Integer.MaxValue)
        End Sub

        ' Adds the item at Position (0 = first to be dequeued); past the end it goes last.
        Public Sub Enqueue(ByVal Item As T, ByVal Position As Integer)
            SyncLock mItems
                mItems.Insert(Math.Max(0, Math.Min(Position, mItems.Count)), Item)
                mItemsWaiting.Set()
            End SyncLock
        End Sub

        ' Takes the first item, waiting for one when the queue is empty.
        Public Function Dequeue() As T
            Do
                SyncLock mItems
                    If mItems.Count > 0 Then
                        Dim Item As T = mItems(0)
                        mItems.RemoveAt(0)
                        If mItems.Count = 0 Then mItemsWaiting.Reset()
                        Return Item
                    End If
                End SyncLock
                mItemsWaiting.WaitOne()
            Loop
        End Function

    End Class

End Namespace

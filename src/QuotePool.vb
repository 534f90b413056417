' Keeps a growing set of reusable Quote objects, hands out a free one under a lock, and takes it
' back through Release.
Option Strict On
Option Explicit On

Public Class QuotePool

    Private ReadOnly pool As New List(Of Quote)
    Private seq As Integer = 0

    Sub New(initialSize As Integer)
        For i = 1 To initialSize
            pool.Add(New Quote)
        Next
    End Sub


    Private ReadOnly locker As Object = New Object

    Function GetNext() As Quote

        SyncLock locker


            For i = 0 To pool.Count - 1
                Dim q = pool(seq)
                ' The cursor advances round-robin, so the next call resumes scanning after the
                ' quote just examined.
                seq = (seq + 1) Mod pool.Count
                If Not q.inUse Then
                    q.inUse = True
                    Return q
                End If
            Next

            ' Every pooled quote is busy, so the pool grows by one, already marked in use.
            Dim nq = New Quote With {.inUse = True}
            pool.Add(nq)
            Return nq

        End SyncLock
    End Function

    Sub Release(q As Quote)
        q.Reset()
        q.inUse = False
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return pool.Count
        End Get
    End Property
End Class

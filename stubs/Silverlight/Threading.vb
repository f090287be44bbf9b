' Stand-in for the Silverlight runtime (System.Windows.Threading): one queue, worked on the host's
' thread by SilverlightPlugin. A SynchronizationContext posts into the same queue, so WebClient
' completions come back on that thread and its running operations are counted.
Imports System.Threading

Namespace System.Windows.Threading

    Public NotInheritable Class Dispatcher
        Private ReadOnly queue As New Queue(Of Action)
        Friend ReadOnly Signal As New AutoResetEvent(False)
        Friend ReadOnly Timers As New List(Of DispatcherTimer)
        Friend Operations As Integer
        Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
        ''' <summary>Time skipped over by a fast wait; added to the clock.</summary>
        Friend Skipped As TimeSpan

        Friend Function Now() As TimeSpan
            Return clock.Elapsed + Skipped
        End Function

        Public Sub BeginInvoke(a As Action)
            SyncLock queue
                queue.Enqueue(a)
            End SyncLock
            Signal.Set()
        End Sub

        ''' <summary>No queued call and no web operation running.</summary>
        Friend ReadOnly Property Idle As Boolean
            Get
                SyncLock queue
                    Return queue.Count = 0 AndAlso Operations = 0
                End SyncLock
            End Get
        End Property

        ''' <summary>Takes the next queued call, else the Tick of a timer that is due.</summary>
        Friend Function NextWork() As Action
            SyncLock queue
                If queue.Count > 0 Then Return queue.Dequeue()
            End SyncLock
            For Each timer In Timers
                If timer.Due <= Now() Then
                    timer.Due = Now() + timer.Interval
                    Return AddressOf timer.RaiseTick
                End If
            Next
            Return Nothing
        End Function

        Friend Function NextDue() As TimeSpan
            Return If(Timers.Count = 0, TimeSpan.MaxValue, Timers.Min(Function(t) t.Due))
        End Function
    End Class

    Public Class DispatcherTimer
        Public Property Interval As TimeSpan
        Friend Due As TimeSpan
        Public Event Tick(sender As Object, e As EventArgs)

        Private ReadOnly Property Owner As Dispatcher
            Get
                Return Deployment.Current.Dispatcher
            End Get
        End Property

        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return Owner.Timers.Contains(Me)
            End Get
        End Property

        Public Sub Start()
            Due = Owner.Now() + Interval
            If Not IsEnabled Then Owner.Timers.Add(Me)
        End Sub

        Public Sub [Stop]()
            Owner.Timers.Remove(Me)
        End Sub

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
    End Class

    Friend Class DispatcherSynchronizationContext
        Inherits SynchronizationContext
        Private ReadOnly dispatcher As Dispatcher

        Friend Sub New(dispatcher As Dispatcher)
            Me.dispatcher = dispatcher
        End Sub

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            dispatcher.BeginInvoke(Sub() d(state))
        End Sub

        Public Overrides Sub OperationStarted()
            Interlocked.Increment(dispatcher.Operations)
        End Sub

        Public Overrides Sub OperationCompleted()
            Interlocked.Decrement(dispatcher.Operations)
            dispatcher.Signal.Set()
        End Sub

        Public Overrides Function CreateCopy() As SynchronizationContext
            Return Me
        End Function
    End Class

End Namespace

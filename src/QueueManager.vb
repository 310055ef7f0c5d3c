' Keeps the ticket queue in the shared database and lets callers wait for changes. Shared methods
' create, acquire, release and delete tickets under one process-wide lock. After the lock is
' released, they wake every live QueueManager instance and then broadcast the affected record
' through LineQueueTicketingHub. Each instance registers itself as a listener when constructed.
' WaitNew blocks until such a wake-up or a timeout, then returns a fresh snapshot, and an instance
' leaves the listener list only when disposed.
Imports System.Data.Entity
Imports System.Threading

Public Class QueueManager
	Implements IDisposable

	''' <summary>
	''' Guards every database read and write in this class; notifications and hub broadcasts run
	''' outside it.
	''' </summary>
	Private Shared ReadOnly ms_objSyncRoot As New Object()
	''' <summary>
	''' Instances to wake on each change; locked on itself, separately from ms_objSyncRoot.
	''' </summary>
	Private Shared ReadOnly ms_lstListeners As New List(Of QueueManager)()

    ''' <summary>
    ''' Builds new arrays from one ordered pass, so both lists come out oldest first.
    ''' </summary>
    Public Shared Function GetQueueState() As QueueState
        Dim lstNowServing As New List(Of DBQueueRecord)()
        Dim lstInQueue As New List(Of DBQueueRecord)()

        SyncLock ms_objSyncRoot
            For Each qr As DBQueueRecord In Database.Instance.QueueRecords. _
                OrderBy(Function(e) e.CreatedUTC)

                Select Case qr.Status
                    Case QueueRecordStatus.InQueue
                        lstInQueue.Add(qr)
                    Case QueueRecordStatus.Acquired
                        lstNowServing.Add(qr)
                End Select
            Next
        End SyncLock

        Return New QueueState() With { _
            .NowServing = lstNowServing.ToArray(), _
            .InQueue = lstInQueue.ToArray() _
        }
    End Function

    ''' <summary>
    ''' Hands the oldest waiting ticket to strClientName and stamps it. With no InQueue record it
    ''' returns Nothing; listeners are still woken, but no hub message is sent.
    ''' </summary>
    Public Shared Function AcquireTicket(strClientName As String) As DBQueueRecord
        Dim qrResult As DBQueueRecord
        SyncLock ms_objSyncRoot
            qrResult = (From e In Database.Instance.QueueRecords. _
                OrderBy(Function(e) e.CreatedUTC) Where e.Status = QueueRecordStatus.InQueue).FirstOrDefault()

            If qrResult IsNot Nothing Then
                qrResult.Status = QueueRecordStatus.Acquired
                qrResult.AcquiredBy = strClientName
                qrResult.AcquiredUTC = DateTime.UtcNow
                Database.Instance.SaveChanges()
            End If
        End SyncLock
        NotifyChangedShared()

        If qrResult IsNot Nothing Then
			LineQueueTicketingHub.QueueServing(qrResult)
		End If
        Return qrResult
    End Function

    Public Shared Function GetCurrentTicket(strClientName As String) As DBQueueRecord
        SyncLock ms_objSyncRoot
            Return (From e In Database.Instance.QueueRecords Where _
                e.AcquiredBy = strClientName AndAlso _
                e.Status = QueueRecordStatus.Acquired).FirstOrDefault()
        End SyncLock
    End Function

    ''' <summary>
    ''' Only an acquired ticket can be released, and releasing deletes the record rather than
    ''' changing its status.
    ''' </summary>
    Public Shared Function ReleaseTicket(strTicketNumber As String) As DBQueueRecord
        Dim qrResult As DBQueueRecord
        SyncLock ms_objSyncRoot
            qrResult = (From e In Database.Instance.QueueRecords Where _
                e.TicketNumber = strTicketNumber AndAlso _
                e.Status = QueueRecordStatus.Acquired).FirstOrDefault()

            If qrResult IsNot Nothing Then
                Database.Instance.QueueRecords.Remove(qrResult)
                Database.Instance.SaveChanges()
            End If
        End SyncLock
        NotifyChangedShared()

        If qrResult IsNot Nothing Then
			LineQueueTicketingHub.QueueReleased(qrResult)
		End If
        Return qrResult
    End Function

    Public Shared Function CreateTicket(strClientName As String) As DBQueueRecord
        Dim qrResult As DBQueueRecord = Nothing
        Dim i As Integer
        SyncLock ms_objSyncRoot
            Dim lstTicketNumbers = Database.Instance.QueueRecords.Select(Function(e) e.TicketNumber).ToList()

            Dim strTicketNumber As String
            ' Tries numbers from the persisted counter, wrapping 99 to 0, at most 100 times.
            ' Example: with counter 98 and 98 taken, it tries 98 and then 99; if 99 is free, 99 is
            ' used and the counter ends at 0.
            Do
                strTicketNumber = AppConfig.Instance.NextTicketNumber.ToString("00")
                AppConfig.Instance.NextTicketNumber = (AppConfig.Instance.NextTicketNumber + 1) Mod 100
                i += 1
            Loop While lstTicketNumbers.Contains(strTicketNumber) And i < 100

            ' With all 100 numbers in use, the loop stops on a taken one: no ticket is created,
            ' nothing is saved and Nothing is returned.
            If Not lstTicketNumbers.Contains(strTicketNumber) Then
                ' The advanced counter is persisted only when a ticket is actually created.
                AppConfig.Instance.Save()
                qrResult = New DBQueueRecord() With { _
                    .TicketNumber = strTicketNumber, _
                    .CreatedBy = strClientName, _
                    .CreatedUTC = DateTime.UtcNow, _
                    .Status = QueueRecordStatus.InQueue _
                }
                Database.Instance.QueueRecords.Add(qrResult)
                Database.Instance.SaveChanges()
            End If
        End SyncLock
        NotifyChangedShared()

        If qrResult IsNot Nothing Then
			LineQueueTicketingHub.QueueAdded(qrResult)
		End If
		Return qrResult
    End Function

    ''' <summary>
    ''' Removes a ticket by number whatever its status, and clients are told it was released.
    ''' </summary>
    Public Shared Function DeleteTicket(strTicketNumber As String) As DBQueueRecord
        Dim qrResult As DBQueueRecord
        SyncLock ms_objSyncRoot
            qrResult = (From e In Database.Instance.QueueRecords Where _
                e.TicketNumber = strTicketNumber).FirstOrDefault()

            If qrResult IsNot Nothing Then
                Database.Instance.QueueRecords.Remove(qrResult)
                Database.Instance.SaveChanges()
            End If
        End SyncLock
		NotifyChangedShared()

		If qrResult IsNot Nothing Then
			LineQueueTicketingHub.QueueReleased(qrResult)
		End If
        Return qrResult
    End Function

    ''' <summary>
    ''' Each event stays set until a WaitNew consumes it, so a change made between waits is not
    ''' lost.
    ''' </summary>
    Private Shared Sub NotifyChangedShared()
        SyncLock ms_lstListeners
            For Each qm In ms_lstListeners
                qm.NotifyChanged()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Auto-reset: one wait clears the signal, so several changes before a wait collapse into one
    ''' wake-up.
    ''' </summary>
    Private m_areMessageWaiting As New AutoResetEvent(False)
    Private m_blnDisposed As Boolean

    Public Sub New()
        SyncLock ms_lstListeners
            ms_lstListeners.Add(Me)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the current state whether the wait was signalled or timed out, and callers cannot
    ''' tell which. Must not be called after Dispose, which sets the event to Nothing.
    ''' </summary>
    Public Function WaitNew(tsTimeout As TimeSpan) As QueueState
        m_areMessageWaiting.WaitOne(tsTimeout)
        Return GetQueueState()
    End Function

    Private Sub NotifyChanged()
        m_areMessageWaiting.Set()
    End Sub

    ''' <summary>
    ''' Leaves the listener list before disposing the event, so NotifyChangedShared no longer
    ''' reaches this instance; later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.m_blnDisposed Then
            If disposing Then
                SyncLock ms_lstListeners
                    If ms_lstListeners.Contains(Me) Then
                        ms_lstListeners.Remove(Me)
                    End If
                End SyncLock

                m_areMessageWaiting.Dispose()
                m_areMessageWaiting = Nothing
            End If
            Me.m_blnDisposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

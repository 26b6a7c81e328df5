' Runs background polling workers for formats, properties, trees and element-change notifications,
' all steered by shared Boolean flags that the main thread sets. A caller sets a delegate through
' a DelegFor… property, starts a worker with its Init… method, then requests work by setting a
' GoOn… flag or by queuing an entry through SetElementInformation…. Each worker checks its flags
' every 50 ms. The formats, properties and element-change workers pass their delegate to
' RDReportCommon.Controller.RDControl. Suspend and Restore toggle the shared wait condition, Stop
' asks the loops to exit, and Stopped reports whether the exits were confirmed; the single shared
' instance comes from Instance.
#Region " Imports "
Imports System.Threading
Imports dramevel.bi.et.common.appl

#End Region
Public Class RDThreadController

#Region " Class Member Declarations "

    'Needed:
    'Threads are only waiting to turn active by booleans that are set from the main thread through 2 methods: Suspend lets them wait for ever (literaly for ever). Restore removes the wait condition otherwise caused by setting the boolean
    'Stop sets a "Stop this thread condition" and removes a possible wait condition.

    'formats
    Private mFormatsThread As Thread
    ''' <summary>
    ''' Passed to UpdateFormatsThreaded on each pass; if it is Nothing when a pass runs, the pass
    ''' only logs a debug failure.
    ''' </summary>
    Private mDelegUpdateFormats As DelegUpdateFormats
    ''' <summary>
    ''' One-shot request: GoOnFormats sets it True and the worker clears it as soon as a pass
    ''' starts, so several requests made before the worker looks collapse into one pass.
    ''' </summary>
    Private mGoOnFormats As Boolean = False
    ''' <summary>
    ''' Stop request; the worker only checks it on an idle iteration, that is when no pass is
    ''' pending or the worker is suspended.
    ''' </summary>
    Private mInterruptFormats As Boolean = False
    ''' <summary>
    ''' While True a pending request is skipped but stays set, so the pass runs after Restore.
    ''' </summary>
    Private mSuspendFormats As Boolean = False
    ''' <summary>
    ''' Written by the worker after its loop ends; read by Stopped.
    ''' </summary>
    Private mInterruptFormatsConfirmed As Boolean = False

    'properties
    Private mPropertiesThread As Thread
    ''' <summary>
    ''' Same roles as the formats fields, for the properties worker.
    ''' </summary>
    Private mDelegUpdateProperties As DelegUpdateProperties
    Private mGoOnProperties As Boolean = False
    Private mInterruptProperties As Boolean = False
    Private mSuspendProperties As Boolean = False
    Private mInterruptPropertiesConfirmed As Boolean = False

    'trees
    Private mTreesThread As Thread
    ''' <summary>
    ''' Same roles as the formats fields, for the trees worker.
    ''' </summary>
    Private mDelegUpdateTrees As DelegUpdateTrees
    Private mGoOnTrees As Boolean = False
    Private mInterruptTrees As Boolean = False
    Private mSuspendTrees As Boolean = False
    ''' <summary>
    ''' Unlike the other confirm flags, the trees worker writes this at the end of every loop
    ''' iteration, not only after leaving the loop.
    ''' </summary>
    Private mInterruptTreesConfirmed As Boolean = False

    'OnElementChanged
    Private mOnElementChangedThread As Thread
    ''' <summary>
    ''' Second element-change worker for the background queue; it shares the suspend, interrupt and
    ''' confirm flags with the first one.
    ''' </summary>
    Private mOnElementChangedThreadBackground As Thread
    Private mDelegOnElementChanged As DelegOnElementChanged
    Private mInterruptOnElementChanged As Boolean = False
    Private mSuspendOnElementChanged As Boolean = False
    Private mInterruptOnElementChangedConfirmed As Boolean = False

    ''' <summary>
    ''' Holds the three arguments of one element change so a worker can replay them later,
    ''' unchanged, to OnElementChangedThreaded.
    ''' </summary>
    Private Class ElementInformation
        ' has to be public for reasons of DelegOnElementChanged
        Public mRedrawNeccessary As RDCommon.RedrawMode
        Public mElement As IRD_Element
        Public mCommand As RDCommandObject

        Public Sub New(ByVal redrawNeccessary As RDCommon.RedrawMode, ByVal iElement As IRD_Element, ByVal iCommand As RDCommandObject)
            mRedrawNeccessary = redrawNeccessary
            mElement = iElement
            mCommand = iCommand
        End Sub
    End Class
    ''' <summary>
    ''' Queue for RunOnElementChanged1: producers add at the end and the worker takes index 0, both
    ''' under a lock on this list, so entries are handled in arrival order.
    ''' </summary>
    Private mElementInformationStack As New ArrayList()

    ''' <summary>
    ''' Same queue discipline, consumed by RunOnElementChangedBackground.
    ''' </summary>
    Private mElementInformationStackBackground As New ArrayList()

#End Region

#Region "Class Member Delegates"
    Public Delegate Sub DelegUpdateFormats()
    Public Delegate Sub DelegUpdateProperties()
    Public Delegate Sub DelegUpdateTrees()
    ''' <summary>
    ''' Parameters match the fields of ElementInformation, so a queued entry maps one to one onto a
    ''' call.
    ''' </summary>
    Public Delegate Sub DelegOnElementChanged(ByVal redrawNeccessary As RDCommon.RedrawMode, ByVal iElement As IRD_Element, ByVal iCommand As RDCommandObject)
#End Region

    '*******************************************************************************************************
    '***** Constructor *************************************************************************************
    '*******************************************************************************************************
#Region " Constructor "
    ''' <summary>
    ''' No worker starts here; each Init… method has to be called separately.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

    '*******************************************************************************************************
    '***** Formats *****************************************************************************************
    '*******************************************************************************************************
#Region " Formats- Thread "
    ''' <summary>
    ''' Resets the stop and suspend flags before starting, so the same controller can start a new
    ''' worker after Stop (an exit suspends the workers before it stops them). A second call without Stop starts a second worker that polls the same flags.
    ''' </summary>
    Public Sub InitFormatsThread()
        mInterruptFormats = False
        mInterruptFormatsConfirmed = False
        mSuspendFormats = False
        mFormatsThread = New Thread(AddressOf RunFormatsUpdate)
        mFormatsThread.Name = "ReportDesigner Formats"
        ' A background thread does not keep the process alive, so the endless loop cannot block
        ' application exit.
        mFormatsThread.IsBackground = True
        mFormatsThread.Priority = ThreadPriority.BelowNormal
        mFormatsThread.Start()
    End Sub

    ''' <summary>
    ''' Each iteration either runs one pass (request pending and not suspended) or, when idle,
    ''' checks for Stop and sleeps 50 ms. Stop is only seen on idle iterations, so a pending request
    ''' is still handled first unless the worker is suspended. Example: GoOn and Stop set together →
    ''' one pass runs, the next iteration is idle and the loop exits.
    ''' </summary>
    Private Sub RunFormatsUpdate()
        Try
            ' The condition is always True; the loop ends only through Exit While or an exception.
            While Not (True = False)
                'has to be kept in this order and seperate  InterruptFormatsStopped  for reasons of synchronization
                If mGoOnFormats And Not mSuspendFormats Then
                    ' Cleared before the update call, so a request set during the pass starts
                    ' another pass instead of being lost.
                    mGoOnFormats = False
                    ' Only logs; the pass still runs while events are suppressed.
                    If RDCommon.SuppressEvents = True Then
                        Log.Push(Log.Level.Debug, "Thread: Suppressed?")
                    End If
                    If Not (mDelegUpdateFormats Is Nothing) Then
                        ' This thread waits for this call to return before polling again, so
                        ' passes never overlap on this worker.
                        RDReportCommon.Controller.RDControl.UpdateFormatsThreaded(mDelegUpdateFormats)
                    Else
                        Log.Debug.Fail("Deleg Formats is Nothing")
                    End If
                Else
                    If mInterruptFormats Then
                        Exit While
                    End If
                    System.Threading.Thread.Sleep(50)
                End If
            End While
        Catch ex As Exception
            Log.Push(Log.Level.Error, "Formats Thrad abort")
            ' Once Stop has been requested, an exception is only recorded by the abort message
            ' above, without the detailed exception log.
            If Not mInterruptFormats Then Log.Debug.Exception(ex, "Main exception in Formats Thread")
        End Try
        ' Reached after Exit While and after a caught exception, so Stopped sees the worker as
        ' ended in both cases.
        mInterruptFormatsConfirmed = True
    End Sub

    Public WriteOnly Property DelegForUpdateFormats() As DelegUpdateFormats
        Set(ByVal Value As DelegUpdateFormats)
            mDelegUpdateFormats = Value
        End Set
    End Property

    ''' <summary>
    ''' True requests one pass; False, if set before the worker looks, withdraws a pending request.
    ''' </summary>
    Public WriteOnly Property GoOnFormats() As Boolean
        Set(ByVal Value As Boolean)
            mGoOnFormats = Value
        End Set
    End Property
#End Region

    '*******************************************************************************************************
    '***** Properties **************************************************************************************
    '*******************************************************************************************************
#Region " Properties- Thread "
    ''' <summary>
    ''' Same start-up as InitFormatsThread but at normal priority, so property updates are scheduled
    ''' ahead of the formats and trees workers.
    ''' </summary>
    Public Sub InitPropertiesThread()
        mInterruptProperties = False
        mInterruptPropertiesConfirmed = False
        mSuspendProperties = False
        mPropertiesThread = New Thread(AddressOf RunPropertiesUpdate)
        mPropertiesThread.Name = "ReportDesigner Properties"
        mPropertiesThread.IsBackground = True
        mPropertiesThread.Priority = ThreadPriority.Normal
        mPropertiesThread.Start()
    End Sub

    ''' <summary>
    ''' Same polling scheme as RunFormatsUpdate, but with no exception handler: an exception from
    ''' the update call ends the thread before mInterruptPropertiesConfirmed is set.
    ''' </summary>
    Private Sub RunPropertiesUpdate()
        While Not True = False
            If mGoOnProperties And Not mSuspendProperties Then
                mGoOnProperties = False
                If RDCommon.SuppressEvents = True Then
                    Log.Push(Log.Level.Debug, "Thread: Suppressed?")
                End If

                If Not (mDelegUpdateProperties Is Nothing) Then
                    RDReportCommon.Controller.RDControl.UpdatePropertiesThreaded(mDelegUpdateProperties)
                Else
                    Log.Debug.Fail("Deleg Properties is Nothing")
                End If
            Else
                If mInterruptProperties Then
                    Exit While
                End If
                System.Threading.Thread.Sleep(50)
            End If
        End While
        mInterruptPropertiesConfirmed = True
    End Sub

    Public WriteOnly Property DelegForUpdateProperties() As DelegUpdateProperties
        Set(ByVal Value As DelegUpdateProperties)
            mDelegUpdateProperties = Value
        End Set
    End Property

    Public WriteOnly Property GoOnProperties() As Boolean
        Set(ByVal Value As Boolean)
            mGoOnProperties = Value
        End Set
    End Property
#End Region

    '*******************************************************************************************************
    '***** Trees *******************************************************************************************
    '*******************************************************************************************************
#Region " Trees- Thread "
    Public Sub InitTreesThread()
        mInterruptTrees = False
        mInterruptTreesConfirmed = False
        mSuspendTrees = False
        mTreesThread = New Thread(AddressOf RunTreesUpdate)
        mTreesThread.Name = "ReportDesigner Trees"
        mTreesThread.IsBackground = True
        mTreesThread.Priority = ThreadPriority.BelowNormal
        mTreesThread.Start()
    End Sub

    ''' <summary>
    ''' A pass here logs and checks the delegate for Nothing, then clears the request; the suspend
    ''' and interrupt rules are the same as in the formats loop.
    ''' </summary>
    Private Sub RunTreesUpdate()
        While Not (True = False)
            If mGoOnTrees And Not mSuspendTrees Then
                If RDCommon.SuppressEvents = True Then
                    Log.Push(Log.Level.Debug, "Thread: Suppressed?")
                End If

                If mDelegUpdateTrees Is Nothing Then
                    Log.Debug.Fail("Deleg Trees is Nothing")
                End If

                ' Cleared after the checks, whereas the formats and properties loops clear the
                ' request before their work.
                mGoOnTrees = False
            Else
                If mInterruptTrees Then
                    Exit While
                End If
                System.Threading.Thread.Sleep(50)
            End If
            mInterruptTreesConfirmed = True
        End While
    End Sub

    Public WriteOnly Property DelegForUpdateTrees() As DelegUpdateTrees
        Set(ByVal Value As DelegUpdateTrees)
            mDelegUpdateTrees = Value
        End Set
    End Property

    Public WriteOnly Property GoOnTrees() As Boolean
        Set(ByVal Value As Boolean)
            mGoOnTrees = Value
        End Set
    End Property


#End Region

    '*******************************************************************************************************
    '***** OnElementChanged ********************************************************************************
    '*******************************************************************************************************
#Region " OnElementChanged- Thread "
    ''' <summary>
    ''' Starts two element-change workers with shared suspend, interrupt and confirm flags: one at
    ''' normal priority on mElementInformationStack and one at below-normal priority on
    ''' mElementInformationStackBackground. The queues are not emptied here, so entries left over
    ''' from before a Stop are handled by the new workers.
    ''' </summary>
    Public Sub InitOnElementChangedThread()
        mInterruptOnElementChanged = False
        mInterruptOnElementChangedConfirmed = False
        mSuspendOnElementChanged = False
        mOnElementChangedThread = New Thread(AddressOf RunOnElementChanged1)
        mOnElementChangedThread.Name = "ReportDesigner OnElementChanged 1"
        mOnElementChangedThread.IsBackground = True
        mOnElementChangedThread.Priority = ThreadPriority.Normal
        mOnElementChangedThread.Start()

        mOnElementChangedThreadBackground = New Thread(AddressOf RunOnElementChangedBackground)
        mOnElementChangedThreadBackground.Name = "ReportDesigner OnElementChanged Background"
        mOnElementChangedThreadBackground.IsBackground = True
        mOnElementChangedThreadBackground.Priority = ThreadPriority.BelowNormal
        mOnElementChangedThreadBackground.Start()
    End Sub

    ''' <summary>
    ''' Takes at most one entry per 50 ms iteration, so a backlog of 10 entries needs at least 10
    ''' iterations, about half a second plus the time of the calls. Stop is checked on every
    ''' iteration here, so entries still queued when Stop is seen stay in the list.
    ''' </summary>
    Private Sub RunOnElementChanged1()
        While Not (True = False)
            ' While events are suppressed or the thread is suspended the queue is left untouched,
            ' and entries wait until suppression ends or Restore.
            If RDCommon.SuppressEvents = True Or mSuspendOnElementChanged = True Then
                Log.Push(Log.Level.Debug, "Thread: Suppressed: RunOnElementChanged skipped")
            Else
                ' Count is read without the lock as a cheap pre-check; the removal itself happens
                ' under the lock.
                If mElementInformationStack.Count > 0 Then
                    'lock needed for mac/linux 
                    'mutex is very expensive (but not the problem), object.Monito (automatiic from lock) is good, readerwriter is better (in newer dot.net libs, not in framework)
                    Try
                        Dim information As ElementInformation = Nothing
                        ' The lock covers only the read and removal, not the call below, so
                        ' producers can keep queuing while a change is processed.
                        SyncLock mElementInformationStack
                            information = CType(mElementInformationStack(0), ElementInformation)
                            mElementInformationStack.RemoveAt(0)
                        End SyncLock
                        If Not information Is Nothing Then
                            ' mDelegOnElementChanged is read at call time, so the delegate set
                            ' most recently is used, even for entries queued before it was set.
                            RDReportCommon.Controller.RDControl.OnElementChangedThreaded(mDelegOnElementChanged, information.mRedrawNeccessary, information.mElement, information.mCommand)
                        End If
                    Catch ex As Exception
                        ' A failing entry is logged and dropped; the loop carries on with the next
                        ' entry.
                        Log.Debug.Exception(ex, "§§ OnElementChange Exception")
                    End Try
                End If
            End If
            Dim mStackCount As Integer = mElementInformationStack.Count

            If mInterruptOnElementChanged Then
                Exit While
            End If
            System.Threading.Thread.Sleep(50)
        End While
        ' Shares this flag with the background worker, so whichever loop exits sets it.
        mInterruptOnElementChangedConfirmed = True
    End Sub

    ''' <summary>
    ''' While suspended this loop only sleeps and never checks Stop, so after Suspend it ends only
    ''' once Restore has been called.
    ''' </summary>
    Private Sub RunOnElementChangedBackground()
        While Not (True = False)
            If mSuspendOnElementChanged = False Then

                If RDCommon.SuppressEvents = True Or mSuspendOnElementChanged = True Then
                    Log.Push(Log.Level.Debug, "Thread: Suppressed: RunOnElementChanged skipped")
                Else

                    If mElementInformationStackBackground.Count > 0 Then
                        'lock needed for mac/linux 
                        'mutex is very expensive (but not the problem), object.Monito (automatiic from lock) is good, readerwriter is better (in newer dot.net libs, not in framework)
                        Try
                            Dim information As ElementInformation = Nothing
                            SyncLock mElementInformationStackBackground
                                information = CType(mElementInformationStackBackground(0), ElementInformation)
                                mElementInformationStackBackground.RemoveAt(0)
                            End SyncLock
                            If Not information Is Nothing Then
                                RDReportCommon.Controller.RDControl.OnElementChangedThreaded(mDelegOnElementChanged, information.mRedrawNeccessary, information.mElement, information.mCommand)
                            End If
                        Catch ex As Exception
                            Log.Debug.Exception(ex, "§§ OnElementChange Exception")
                        End Try
                    End If
                End If

                If mInterruptOnElementChanged Then
                    Exit While
                End If
                System.Threading.Thread.Sleep(50)
            Else
                System.Threading.Thread.Sleep(50)
            End If
        End While
        mInterruptOnElementChangedConfirmed = True
    End Sub


    Public WriteOnly Property DelegForOnElementChanged() As DelegOnElementChanged
        Set(ByVal Value As DelegOnElementChanged)
            mDelegOnElementChanged = Value
        End Set
    End Property


    ''' <summary>
    ''' While RDCommon.SuppressEvents is True the change is discarded, not deferred; entries already
    ''' queued are only held back by the worker until suppression ends.
    ''' </summary>
    Public Sub SetElementInformation(ByVal redrawNeccessary As RDCommon.RedrawMode, ByVal iElement As IRD_Element, ByVal iCommand As RDCommandObject)
        If RDCommon.SuppressEvents = False Then
            'lock needed for mac/linux 
            'mutex is very expensive (but not the problem), object.Monito (automatiic from lock) is good, readerwriter is better (is in newer dot.net libs, not in framework)
            SyncLock mElementInformationStack
                mElementInformationStack.Add(New ElementInformation(redrawNeccessary, iElement, iCommand))
            End SyncLock
        End If
    End Sub


    ''' <summary>
    ''' Same as SetElementInformation, but feeds the low-priority background queue.
    ''' </summary>
    Public Sub SetElementInformationBackground(ByVal redrawNeccessary As RDCommon.RedrawMode, ByVal iElement As IRD_Element, ByVal iCommand As RDCommandObject)
        If RDCommon.SuppressEvents = False Then
            'lock needed for mac/linux 
            'mutex is very expensive (but not the problem), object.Monito (automatiic from lock) is good, readerwriter is better (is in newer dot.net libs, not in framework)
            SyncLock mElementInformationStackBackground
                mElementInformationStackBackground.Add(New ElementInformation(redrawNeccessary, iElement, iCommand))
            End SyncLock
        End If
    End Sub


#End Region

    '*******************************************************************************************************
    '***** Everything **************************************************************************************
    '*******************************************************************************************************
#Region " Suspend, Restore und Stop, Stopped "

    ''' <summary>
    ''' Sets the wait condition for every worker at once and returns immediately; a pass already
    ''' running completes, and requests or entries raised meanwhile stay pending until Restore.
    ''' </summary>
    Public Sub Suspend()
        mSuspendTrees = True
        mSuspendProperties = True
        mSuspendFormats = True
        mSuspendOnElementChanged = True
    End Sub

    Public Sub Restore()
        mSuspendTrees = False
        mSuspendProperties = False
        mSuspendFormats = False
        mSuspendOnElementChanged = False
    End Sub

    ''' <summary>
    ''' Only requests the exit and does not wait; poll Stopped to learn when the loops have ended. A
    ''' suspended formats, properties, trees or first element-change worker still exits at its next
    ''' idle check.
    ''' </summary>
    Public Sub [Stop]()
        mInterruptTrees = True
        mInterruptProperties = True
        mInterruptFormats = True
        mInterruptOnElementChanged = True
    End Sub

    ''' <summary>
    ''' Starts from True and ANDs in the confirm flag of each worker whose Thread has been created,
    ''' so workers never started do not hold it back; before any Init call it returns True. Example:
    ''' formats confirmed and properties still running → False.
    ''' </summary>
    Public Function Stopped() As Boolean
        'not tested, but in principle it should work 
        Dim mResult As Boolean = True
        If Not mTreesThread Is Nothing Then
            mResult = mResult And mInterruptTreesConfirmed
        End If
        If Not mPropertiesThread Is Nothing Then
            mResult = mResult And mInterruptPropertiesConfirmed
        End If
        If Not mFormatsThread Is Nothing Then
            mResult = mResult And mInterruptFormatsConfirmed
        End If
        If Not mOnElementChangedThread Is Nothing Then
            mResult = mResult And mInterruptOnElementChangedConfirmed
        End If
        Return mResult
    End Function

#End Region

    '*******************************************************************************************************
    '***** Singelton Constructor ***************************************************************************
    '*******************************************************************************************************
#Region "Singelton Constructor"

    Private Shared mRDThreadController As RDThreadController
    ''' <summary>
    ''' Created lazily on first access; every caller shares this instance and therefore the same
    ''' flags, delegates and queues.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As RDThreadController
        Get
            If mRDThreadController Is Nothing Then
                mRDThreadController = New RDThreadController
            End If
            Return mRDThreadController
        End Get
    End Property
#End Region

End Class

' Runs step-by-step guided tours over WPF controls. A Tutorial holds an ordered list of
' TutorialStep objects, each tied to a host control whose template or name scope contains a
' TutorialView named PART_tutorialView. Steps are shown one at a time by telling that view which
' rectangle to leave uncovered around the highlighted element. A step ends through NextStep,
' triggered by a reflected event on the element wired by AddEventHandler, by a per-step one-second
' timer, or by callers. A shared flag allows only one running tutorial in the process, and a
' shared event lets StopActiveTutorial stop whichever instance is running.
Imports System.Windows
Imports System.Windows.Forms
Imports TorbeRix.NET.Controls

Public Class Tutorial
    Private Delegate Sub StopActiveTutorialEventHandler()
    Public Delegate Sub eventHandlerDelegate(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Every Tutorial subscribes in its constructor, so raising this calls StopTutorial on all
    ''' instances; only the running one passes StopTutorial's guard.
    ''' </summary>
    Private Shared Event StopActiveTutorialEvent As StopActiveTutorialEventHandler 'this event stops previous tutorial

    ''' <summary>
    ''' Records every handler AddEventHandler attaches, so Reset can rebuild and detach each one.
    ''' </summary>
    Public handledEvents As New ObservableCollectionEx(Of HandledEvent)

    Public Shared Sub StopActiveTutorial()
        RaiseEvent StopActiveTutorialEvent()
    End Sub

    Public Shared Sub StartVideoTutorial(ByVal videoID As VideoTutorial)
        Try

            ' Opens the built URL with the system's default handler. The query carries a fixed ID,
            ' the video enum's numeric value and the account type. Failures are only logged.
            System.Diagnostics.Process.Start(Globals.redirectASP & "ID=" & 17 & "&VID=" & videoID & "&U=" & Globals.oClnPrms.accType)
        Catch ex As Exception
            Util1.WriteToErrorLog("Tutorial class StartVideoTutorial error: " & ex.Message)
        End Try
    End Sub


    'only one tutorail can be active at once
    Private Shared Property _someActiveTutorial As Boolean
    ''' <summary>
    ''' True while any Tutorial is running; StartTutorial refuses to start another while it is set.
    ''' </summary>
    Public Shared ReadOnly Property SomeActiveTutorial As Boolean
        Get
            Return _someActiveTutorial
        End Get
    End Property

    ''' <summary>
    ''' Holds what RemoveEventHandler needs to recreate an equal delegate.
    ''' </summary>
    Public Class HandledEvent
        Public eventInfo As System.Reflection.EventInfo
        Public item As Object
        Public handler As eventHandlerDelegate
        Public target As Object
    End Class

    Private steps As New ObservableCollectionEx(Of TutorialStep)
    Private currentStep As TutorialStep
    ''' <summary>
    ''' Only reported back through StepsCount and each step's TotalStepsCount; it is never compared
    ''' with the actual number of steps.
    ''' </summary>
    Private _stepsCount As Integer 'should be provided by owner of the tutorial code
    Private _isActiveTutorial As Boolean
    Private _ResetOnStop As Boolean

    Public Sub New(Optional ByVal totalStepsCount As Integer = 0)
        _stepsCount = totalStepsCount
        AddHandler StopActiveTutorialEvent, AddressOf StopTutorial
    End Sub

    ''' <summary>
    ''' Start and end steps zero all four margins, so nothing is covered. Other steps set the
    ''' margins so that, with offset 2, the uncovered frame is 2 units larger than the element on
    ''' every side. Example: element at (100,50) in the parent, 80x20, view 400x300, gives HideTop
    ''' 48, HideLeft 98, HideBottom 300-70-2 = 228, HideRight 400-180-2 = 218.
    ''' </summary>
    Private Sub ExecuteCurrentStep()
        If currentStep Is Nothing Then Exit Sub

        Dim el As FrameworkElement = currentStep.HighlightControl
        Dim WdElToPbxOnTopX, WdElToPbxHeight, WdElToPbxWidth As Double
        Dim WdElToPbxOnTopY As New Point
        Dim pbx As System.Windows.Controls.Control = currentStep.ParentControl
        Dim view As TutorialView = currentStep.View

        If currentStep.DisplayType = TutorialStep.DisplayTypeEnum.TutorialStart Or currentStep.DisplayType = TutorialStep.DisplayTypeEnum.TutorialEnd Then
            view.HideTop = 0
            view.HideBottom = 0
            view.HideLeft = 0
            view.HideRight = 0
            view.TutorialModeOn = True

            view.RefreshTutorialPopup()
        ElseIf (el IsNot Nothing) And (pbx IsNot Nothing) Then
            Try
                ' If el is not a descendant of pbx the transform throws; the point then stays at
                ' (0,0), placing the frame at the top-left corner.
                WdElToPbxOnTopY = el.TransformToAncestor(pbx).Transform(New Point(0, 0))
            Catch ex As Exception
            End Try

            WdElToPbxWidth = el.ActualWidth
            WdElToPbxHeight = el.ActualHeight

            Dim tutorialHighlightOffset As Integer = 2

            view.HideTop = WdElToPbxOnTopY.Y - tutorialHighlightOffset
            view.HideLeft = WdElToPbxOnTopY.X - tutorialHighlightOffset
            view.HideBottom = view.ActualHeight - (WdElToPbxOnTopY.Y + WdElToPbxHeight) - tutorialHighlightOffset
            view.HideRight = view.ActualWidth - (WdElToPbxOnTopY.X + WdElToPbxWidth) - tutorialHighlightOffset
            view.TutorialModeOn = True
            view.RefreshTutorialPopup()
        End If
    End Sub

    ''' <summary>
    ''' Used when a trigger event is given without a custom handler; AddEventHandler binds it to
    ''' this Tutorial.
    ''' </summary>
    Private Sub defaultNextStepEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        NextStep()
    End Sub

    Public Function AddTutorialStep(ByVal parentControl As System.Windows.Controls.Control, _
                                    ByVal highlightElement As FrameworkElement, _
                                    ByVal message As String, _
                                    Optional ByVal nextStepTrigger As System.Reflection.EventInfo = Nothing, _
                                    Optional ByVal customSubHandler As eventHandlerDelegate = Nothing, _
                                    Optional ByVal customSubHandlerTarget As Object = Nothing, _
                                    Optional ByVal hideNextStepButton As Boolean = False, _
                                    Optional ByVal stepType As TutorialStep.DisplayTypeEnum = TutorialStep.DisplayTypeEnum.HighlightAndCover, _
                                    Optional ByVal timeOut As Integer = 0, Optional ByVal timeOutBehaviour As TutorialStep.TimeOutBehaviourEnum = TutorialStep.TimeOutBehaviourEnum.StopTutorial, Optional ByVal headerMessage As String = "", Optional ByVal VideoTutorial As VideoTutorial = Global.TorbeRix.NET.VideoTutorial.Home) As TutorialStep

        ' Looks first in the control's template, then in its name scope. If neither has a view,
        ' Nothing is returned before any handler is attached.
        Dim view As TutorialView = DirectCast(parentControl.Template.FindName("PART_tutorialView", parentControl), TutorialView)
        If view Is Nothing Then
            view = DirectCast(parentControl.FindName("PART_tutorialView"), TutorialView)
            If view Is Nothing Then Return Nothing
        End If

        ' The trigger is subscribed now, not when the step activates. While the tutorial runs,
        ' raising it advances from whichever step is current.
        If nextStepTrigger IsNot Nothing Then
            If customSubHandler Is Nothing Then
                AddEventHandler(nextStepTrigger, highlightElement, AddressOf defaultNextStepEventHandler, Me)
            Else
                ' Custom handlers default to the parent control as target, so their method must be
                ' bindable as an instance method on that object.
                If customSubHandlerTarget Is Nothing Then customSubHandlerTarget = parentControl
                AddEventHandler(nextStepTrigger, highlightElement, customSubHandler, customSubHandlerTarget)
            End If
        End If

        ' Index equals the step's position in steps, which NextStep relies on to find the
        ' following step.
        Dim stepIndex As Integer = steps.Count

        ' A timeOut above 0 gives the step its own one-second timer.
        Dim step1 As New TutorialStep(Me, timeOut) With {
                .Index = stepIndex,
                .Message = message,
                .HideNextStepButton = hideNextStepButton,
                .HighlightControl = highlightElement,
                .ParentControl = parentControl,
                .DisplayType = stepType,
                .View = view,
                .TimeOutBehaviour = timeOutBehaviour,
                .HeaderMessage = headerMessage,
                .VideoID = VideoTutorial}

        steps.Add(step1)

        Return step1
    End Function

    Public Sub AddEventHandler(ByVal eventInfo As System.Reflection.EventInfo, ByVal item As Object, ByVal action As eventHandlerDelegate, ByVal target As Object)
        ' The action's method is rebound to target as the event's own delegate type. Its signature
        ' must therefore fit that handler type, or CreateDelegate throws.
        Dim handler As [Delegate] = [Delegate].CreateDelegate(eventInfo.EventHandlerType, target, action.Method)
        eventInfo.AddEventHandler(item, handler)
        handledEvents.Add(New HandledEvent With {.eventInfo = eventInfo, .item = item, .handler = action, .target = target})
    End Sub

    Public Sub RemoveEventHandler(ByVal eventInfo As System.Reflection.EventInfo, ByVal item As Object, ByVal action As eventHandlerDelegate, ByVal target As Object)
        ' Recreates a delegate with the same target and method as the one added, which is what
        ' event removal matches on.
        Dim handler As [Delegate] = [Delegate].CreateDelegate(eventInfo.EventHandlerType, target, action.Method)
        eventInfo.RemoveEventHandler(item, handler)
    End Sub

    Public Overridable Sub StartTutorial()
        ' Starts only if no tutorial is running anywhere and this one has at least one step. The
        ' shared flag is set before the state-change event, so listeners see True.
        If Not (SomeActiveTutorial = True) And Not (_isActiveTutorial = True) Then
            If steps IsNot Nothing Then
                If steps.Count > 0 Then
                    _someActiveTutorial = True
                    Globals.DeltaEvents.RaiseTutorialStateChanged(Me, _someActiveTutorial)
                    _isActiveTutorial = True
                    currentStep = steps(0)
                    currentStep.ActivateStep()
                    ExecuteCurrentStep()

                End If
            End If
        End If
    End Sub

    Public Sub StopTutorial()
        ' Stopping an inactive tutorial does nothing, which lets the shared stop event reach every
        ' instance harmlessly.
        If (_isActiveTutorial = True) And (SomeActiveTutorial = True) Then
            If currentStep IsNot Nothing Then
                currentStep.DeactivateStep()
                currentStep = Nothing
            End If
            _someActiveTutorial = False
            Globals.DeltaEvents.RaiseTutorialStateChanged(Me, _someActiveTutorial)
            _isActiveTutorial = False
            ' With ResetOnStop the handlers and steps are discarded, so steps must be added again
            ' before the tutorial can restart.
            If ResetOnStop = True Then Reset()
        End If
    End Sub

    Public Sub NextStep()
        If _isActiveTutorial = True Then
            If currentStep IsNot Nothing Then
                ' On the last step advancing stops the tutorial; with 3 steps, NextStep on index 2
                ' stops instead of moving on.
                If currentStep.Index >= steps.Count - 1 Then
                    StopTutorial()
                Else
                    currentStep.DeactivateStep()
                    Dim nextIndex As Integer = currentStep.Index + 1
                    currentStep = steps(nextIndex)
                    currentStep.ActivateStep()
                    ExecuteCurrentStep()
                End If
            Else
                StopTutorial()
            End If
        End If
    End Sub

    Public Sub RefreshCurrentStep()
        If _isActiveTutorial = True Then
            ExecuteCurrentStep()
        End If
    End Sub

    ''' <summary>
    ''' Detaches every recorded trigger handler and empties both lists; a running tutorial is not
    ''' stopped by this.
    ''' </summary>
    Public Sub Reset()
        For Each item As HandledEvent In handledEvents
            RemoveEventHandler(item.eventInfo, item.item, item.handler, item.target)
        Next
        handledEvents.Clear()
        TutorialSteps.Clear()
    End Sub

    Public ReadOnly Property IsActiveTutorial As Boolean
        Get
            Return _isActiveTutorial
        End Get
    End Property

    Public Property ResetOnStop As Boolean
        Set(ByVal value As Boolean)
            _ResetOnStop = value
        End Set
        Get
            Return _ResetOnStop
        End Get
    End Property

    Public ReadOnly Property TutorialSteps As ObservableCollectionEx(Of TutorialStep)
        Get
            Return steps
        End Get
    End Property

    Public ReadOnly Property CurrentTutorialStep As TutorialStep
        Get
            Return currentStep
        End Get
    End Property


    Public Property StepsCount As Double
        Set(ByVal value As Double)
            _stepsCount = value
        End Set
        Get
            Return _stepsCount
        End Get
    End Property

End Class

''' <summary>
''' One step of a Tutorial: its messages, the element to highlight, the TutorialView that shows it
''' and an optional timeout that advances or ends the tutorial.
''' </summary>
Public Class TutorialStep

    ''' <summary>
    ''' Raised by NextStep before advancing; a handler can set CancelStepEnd to True to keep the
    ''' tutorial on this step.
    ''' </summary>
    Public Event StepEnd(ByVal sender As TutorialStep, ByVal e As RoutedEventArgs)
    Dim _Index As Integer
    Public Enum DisplayTypeEnum
        Highlight
        HighlightAndCover
        HighlightAndCoverReadOnly
        TutorialStart
        TutorialEnd
        PopupMessage
    End Enum

    Public Enum TimeOutBehaviourEnum
        NextStep
        StopTutorial
    End Enum

    Public Sub Refresh()
        If Tutorial IsNot Nothing Then
            Tutorial.RefreshCurrentStep()
        End If
    End Sub

    Public Sub NextStep()
        If Tutorial IsNot Nothing Then

            ' Cleared before raising, so only a handler run by this call can cancel.
            CancelStepEnd = False

            Dim e As New RoutedEventArgs
            RaiseEvent StepEnd(Me, Nothing)
            If CancelStepEnd = False Then
                Tutorial.NextStep()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Hands the step to the view and refreshes on size changes of the highlighted element, so the
    ''' uncovered frame follows it.
    ''' </summary>
    Public Sub ActivateStep()
        If View IsNot Nothing Then
            View.CurrentTutorialStep = Me
            If HighlightControl IsNot Nothing Then
                AddHandler HighlightControl.SizeChanged, AddressOf HighlightControl_SizeChanged
            End If
        End If

        If timerTimeOut IsNot Nothing Then
            timerTimeOut.Start()
        End If
    End Sub

    ''' <summary>
    ''' Undoes ActivateStep. It turns the cover off, detaches the size handler, and stops the timer
    ''' with its count reset, so a later activation waits the full timeout again.
    ''' </summary>
    Public Sub DeactivateStep()
        If View IsNot Nothing Then
            View.TutorialModeOn = False
            View.CurrentTutorialStep = Nothing
            If HighlightControl IsNot Nothing Then
                RemoveHandler HighlightControl.SizeChanged, AddressOf HighlightControl_SizeChanged
            End If
        End If

        If timerTimeOut IsNot Nothing Then
            timerTimeOut.Stop()
            tempSeconds = 0
        End If
    End Sub

    Public Sub SkipTutorial()
        If Tutorial IsNot Nothing Then
            Tutorial.StopTutorial()
        End If
    End Sub

    ''' <summary>
    ''' Counts seconds while the step is active; with TimeOut 5 the fifth tick advances or stops the
    ''' tutorial, depending on TimeOutBehaviour. If a StepEnd handler cancels, the timer keeps
    ''' running and fires the same action on each later tick.
    ''' </summary>
    Private Sub timerTimeOut_Tick(ByVal sender As Object, ByVal e As EventArgs)
        tempSeconds += 1

        If tempSeconds >= TimeOut Then
            If TimeOutBehaviour = TimeOutBehaviourEnum.NextStep Then
                NextStep()
            Else
                SkipTutorial()
            End If
        End If


    End Sub

    Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property

    Public Property Message As String

    Public Property HeaderMessage As String

    Public Property HighlightControl As FrameworkElement

    Public Property ParentControl As System.Windows.Controls.Control

    Public Property HideNextStepButton As Boolean

    Public Property DisplayType As DisplayTypeEnum

    Public Property View As TutorialView

    Public Property DontSkipOnParentClose As Boolean

    ''' <summary>
    ''' Set by StepEnd handlers and reset to False at the start of each NextStep.
    ''' </summary>
    Public CancelStepEnd As Boolean

    Public Property TimeOutBehaviour As TimeOutBehaviourEnum = TimeOutBehaviourEnum.StopTutorial

    ''' <summary>
    ''' In seconds, and only set when the constructor gets a positive interval.
    ''' </summary>
    Private Property TimeOut As Double

    Private _VideoID As VideoTutorial
    Public Property VideoID As VideoTutorial
        Get
            Return _VideoID
        End Get
        Set(ByVal value As VideoTutorial)
            _VideoID = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing when the step has no timeout; each use checks for that.
    ''' </summary>
    Private timerTimeOut As Timer
    Private tempSeconds As Integer
    Private Tutorial As Tutorial

    Public ReadOnly Property TotalStepsCount() As Double
        Get
            If Tutorial IsNot Nothing Then
                Return Tutorial.StepsCount
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' With a 1000 ms interval, TimeOut counts whole seconds. The timer is not started here;
    ''' ActivateStep starts it.
    ''' </summary>
    Public Sub New(ByVal parentTutorial As Tutorial, Optional ByVal timeOutInterval As Double = 0)
        Me.Tutorial = parentTutorial
        If timeOutInterval > 0 Then
            TimeOut = timeOutInterval
            timerTimeOut = New Timer()
            timerTimeOut.Interval = 1000
            AddHandler timerTimeOut.Tick, AddressOf timerTimeOut_Tick
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the uncovered frame through the owning Tutorial, which acts only while it is
    ''' running.
    ''' </summary>
    Private Sub HighlightControl_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        Refresh()
    End Sub
End Class

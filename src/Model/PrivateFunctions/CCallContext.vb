' Tracks which action is in progress, allowing one action to be nested inside another when either
' is a resolve step. EnterGlobalAction overloads record an action or a function event,
' GlobalActionDone ends it and reports which action finished. The object also keeps the
' highest-ranked action since the external control was last read. Each of the read-only properties
' that report the latched notify flag or the external-control action clears its value when read.
Imports MIDETRA.DTM.PrivateFunctions.TCurrentAction
Namespace Model.PrivateFunctions
Public Class CCallContext
    Enum eAction
        aaUnkown
        aaDefault
        aaSetLanguage
        aaResolve
        aaResolved
        aaGUISetParam
        aaPrivFuncSetParam
        aaFrameSetParam
        aaSetCommuication
        aaValidateDevice
        aaReadDevice
        aaWriteDevice
        aaLoadFile
        aaSaveFile
        aaExCtrlUpdateDataTo
        aaExCtrlUpdateDataFrom
        aaExCtrlApplyData
        aaGetExtControl
    End Enum
    ''' <summary>
    ''' Indexed by eAction's ordinal, so its 18 entries must stay in the same order as the enum
    ''' members.
    ''' </summary>
    Private Shared m_ActionTable() As MIDETRA.DTM.PrivateFunctions.TCurrentAction = _
        {acNothing, acDefault, acNothing, acNothing, acNothing, acFunctionStopped, acFunctionStopped, _
        acFunctionStopped, acNothing, acNothing, acSend, acReceive, acLoadApplication, _
        acSaveApplication, acNothing, acNothing, acUpdateInstanceParameter, acFunctionStopped}

    Private m_GlobalAction As eAction
    Private m_NestedAction As eAction
    Private m_ExtCtrlAction As eAction
    Private m_ExtCtrlOpened As Boolean
    Private m_NotifyChange As Boolean

    Public Shared Function ConvertAction(ByVal anAction As eAction) As MIDETRA.DTM.PrivateFunctions.TCurrentAction

        Return m_ActionTable(anAction)
    End Function

    Public Sub New()

        m_GlobalAction = eAction.aaUnkown
        m_NestedAction = eAction.aaUnkown
        m_ExtCtrlAction = eAction.aaUnkown
        m_ExtCtrlOpened = False
        m_NotifyChange = False
    End Sub

    Public Sub EnterGlobalAction(ByVal anAction As eAction)

        m_GlobalAction = anAction
    End Sub

    ''' <summary>
    ''' Returns True when a different action was already active. When nesting is accepted and
    ''' neither action is a resolve, the current action is kept and the new one is ignored.
    ''' </summary>
    Public Function EnterGlobalAction(ByVal anAction As eAction, ByVal abAcceptNested As Boolean) As Boolean

        Dim lbRes As Boolean = (m_GlobalAction <> eAction.aaUnkown) AndAlso (m_GlobalAction <> anAction)

        If lbRes = True Then

            If abAcceptNested = True Then

                ' A resolve may wrap another action and vice versa. For example, active aaLoadFile
                ' then aaResolve leaves nested aaLoadFile and global aaResolve.
                If ((anAction = eAction.aaResolve) AndAlso (m_GlobalAction <> eAction.aaUnkown)) OrElse (m_GlobalAction = eAction.aaResolve) Then

                    m_NestedAction = m_GlobalAction
                    m_GlobalAction = eAction.aaUnkown

                Else

                    Return True
                End If
            End If
        End If

        EnterGlobalAction(anAction)

        Return lbRes
    End Function

    ''' <summary>
    ''' Returns True only for external-control callers whose event has the ftArgValue or ftArgState
    ''' bit set. Other callers get False and have the result latched into m_NotifyChange instead.
    ''' </summary>
    Public Function EnterGlobalAction(ByVal anEventId As IFunctionNotify.ftEvent, ByVal abFromExternalControl As Boolean) As Boolean

        Dim lbRes As Boolean

        lbRes = (anEventId And IFunctionNotify.ftEvent.ftArgValue) = IFunctionNotify.ftEvent.ftArgValue

        If lbRes = True Then

            EnterGlobalAction(eAction.aaPrivFuncSetParam, True)
        End If

        lbRes = lbRes OrElse ((anEventId And IFunctionNotify.ftEvent.ftArgState) = IFunctionNotify.ftEvent.ftArgState)

        If abFromExternalControl = True Then

            Return lbRes
        ElseIf m_NotifyChange = False Then

            ' Only a False flag is overwritten, so a pending change stays set until IsNotifyChange
            ' reads it.
            m_NotifyChange = lbRes
        End If

        Return False
    End Function

    ''' <summary>
    ''' Ends the current action and returns the action that should be reported as finished. Both
    ''' action slots are then cleared.
    ''' </summary>
    Public Function GlobalActionDone(ByVal anAction As eAction) As eAction
        Dim liRes As eAction = anAction
        Dim liExtCtrlAction As eAction = m_ExtCtrlAction

        If anAction = eAction.aaResolved Then

            ' Resolve was outermost, so the nested action is reported, or aaUnkown if nothing was
            ' nested.
            If m_GlobalAction = eAction.aaResolve Then

                If m_NestedAction = eAction.aaUnkown Then

                    liRes = eAction.aaUnkown
                Else

                    liExtCtrlAction = m_NestedAction
                    liRes = m_NestedAction
                End If

            ElseIf m_NestedAction = eAction.aaResolve Then

                liRes = m_GlobalAction
            Else

                liExtCtrlAction = m_NestedAction
                liRes = m_NestedAction
            End If
        ElseIf anAction = eAction.aaValidateDevice Then

            ' Device validation reports the active action and leaves the external-control
            ' candidate unchanged.
            liRes = m_GlobalAction
        Else

            liExtCtrlAction = anAction
        End If

        ' By enum ordinal, only a higher action replaces the stored one. For example, stored
        ' aaReadDevice (10) survives a later aaSetLanguage (2).
        If liExtCtrlAction > m_ExtCtrlAction Then

            m_ExtCtrlAction = liExtCtrlAction
        End If

        m_GlobalAction = eAction.aaUnkown
        m_NestedAction = eAction.aaUnkown

        Return liRes
    End Function

    Public ReadOnly Property IsNotifyChange() As Boolean
        Get
            Dim lbNotify As Boolean = m_NotifyChange

            m_NotifyChange = False

            Return lbNotify
        End Get
    End Property

    Public ReadOnly Property CurrentAction() As eAction
        Get

            Return m_GlobalAction
        End Get
    End Property

    Public ReadOnly Property CurrentExtCtrlAction() As eAction
        Get
            Dim lrPrevExtCtrlAction As eAction = m_ExtCtrlAction

            ' aaUnkown is reported as aaResolved.
            If lrPrevExtCtrlAction = eAction.aaUnkown Then

                lrPrevExtCtrlAction = eAction.aaResolved
            End If

            m_ExtCtrlAction = eAction.aaUnkown

            Return lrPrevExtCtrlAction
        End Get
    End Property
End Class
End Namespace

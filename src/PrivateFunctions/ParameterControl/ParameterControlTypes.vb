Namespace PrivateFunctions.ParameterControl

    ''' <summary>
    ''' How a parameter control edits its value.
    ''' </summary>
    Public Enum ParamStyle
        Check
        Execute
        List
        Range
        Value
        Display
    End Enum

    ''' <summary>
    ''' Where the value comes from (Original, Modified, Corresponding) with the error bits ORed on.
    ''' </summary>
    <Flags()> _
    Public Enum ParamState
        Original = 0
        Modified = 1
        Corresponding = 2
        CommandFailure = 4
        PresetFailure = 8
        PostsetFailure = 16
        RangeViolated = 32
        Tampered = 64
    End Enum

    ''' <summary>
    ''' The elements of a parameter control that can be clicked.
    ''' </summary>
    Public Enum CtlElement
        ActionButton
    End Enum

    ''' <summary>
    ''' What an update of the parameter controls refreshes.
    ''' </summary>
    Public Enum UpdateDataAction
        UpdateAll
        UpdateCommunication
    End Enum

    ''' <summary>
    ''' Lock state set on a control while a pre-edit step runs.
    ''' </summary>
    Public Enum PreEditState
        Unlocked
        Locked
    End Enum

    Public Class ElementEventArgs
        Inherits EventArgs

        Private m_Element As CtlElement

        Public Sub New(ByVal aElement As CtlElement)
            m_Element = aElement
        End Sub

        Public ReadOnly Property Element() As CtlElement
            Get
                Return m_Element
            End Get
        End Property
    End Class

    Public Class ChangedEventArgs
        Inherits EventArgs

        Private m_Changed As Boolean

        Public Sub New(ByVal aChanged As Boolean)
            m_Changed = aChanged
        End Sub

        ''' <summary>
        ''' True when the edit changed the value.
        ''' </summary>
        Public ReadOnly Property Changed() As Boolean
            Get
                Return m_Changed
            End Get
        End Property
    End Class

End Namespace

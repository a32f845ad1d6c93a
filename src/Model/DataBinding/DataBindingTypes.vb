Namespace Model.DataBinding

    ''' <summary>
    ''' State of a parameter's value, shown by its status icon.
    ''' </summary>
    Public Enum ParameterState
        Unknown
        Valid
        Failed
        Inconsistent
        NotApplicable
        Ok
        Modified
        InvalidValue
        InsecureValue
        Cleared
    End Enum

    ''' <summary>
    ''' Where a parameter's value came from.
    ''' </summary>
    Public Enum ParameterSource
        NotApplicable
        User
        Proposal
        Modified
        Consistency
    End Enum

    ''' <summary>
    ''' How a parameter is shown and edited.
    ''' </summary>
    Public Enum ParameterStyle
        Check
        IPAddress
        List
        Range
        Value
        [ReadOnly]
        Selection
        Display
    End Enum

    ''' <summary>
    ''' States of a group's tree node, each shown by its own image.
    ''' </summary>
    Public Enum GroupTreeNodeStates
        NoGroup
        BatchGroupOpened
        BatchGroupClosed
        BatchGroupError
        BatchGroupWarning
        BatchGroupNoWarningNoError
        BatchGroupNoWarningNoErrorSelected
        DateGroupOpened
        DateGroupClosed
        DateGroupError
        DateGroupWarning
        DateGroupNoWarningNoError
        DateGroupNoWarningNoErrorSelected
        EventGroupOpened
        EventGroupClosed
        EventGroupError
        EventGroupWarning
        EventGroupNoWarningNoError
        ClosedEventGroupError
        ClosedEventGroupWarning
        ClosedEventGroupNoError
    End Enum

    ''' <summary>
    ''' Externe Steuerung eines Datenmodells.
    ''' </summary>
    Public Interface IExternControl
    End Interface

End Namespace

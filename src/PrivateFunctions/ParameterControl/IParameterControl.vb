Namespace PrivateFunctions.ParameterControl

    ''' <summary>
    ''' A control that shows and edits one parameter, found by its ParameterId. Controls sharing one
    ''' place are chained through NextConsumer.
    ''' </summary>
    Public Interface IParameterControl

#Region "Binding"
        ReadOnly Property ParameterId() As String
        ReadOnly Property NextConsumer() As IParameterControl
        ReadOnly Property HideInParameterGrid() As Boolean
#End Region

#Region "Events"
        ''' <summary>
        ''' Raised before an edit begins; a handler cancels it through e.Cancel.
        ''' </summary>
        Event StartEdit As CancelEventHandler
        Event ValueChanged As EventHandler
        Event EndEdit As EventHandler(Of ChangedEventArgs)
        Event ElementClicked As EventHandler(Of ElementEventArgs)
#End Region

#Region "Value"
        ''' <summary>
        ''' Setting the value resets ValueIsChanged.
        ''' </summary>
        Property Value() As String
        ''' <summary>
        ''' Puts a value into the edit box as if the user had typed it.
        ''' </summary>
        Sub SetEditValue(ByVal aValue As String)
        ReadOnly Property IsInEditMode() As Boolean
        ReadOnly Property ValueIsChanged() As Boolean
        ReadOnly Property RawValueNeeded() As Boolean
        Property ValueList() As String()
        Property ValueMaxLength() As Integer
        Sub FinishEditing(ByVal abCancel As Boolean)
#End Region

#Region "Representation"
        Property LabelText() As String
        Property UnitText() As String
        Property HelpText() As String
        Property ValueToolTip() As String
        Property ValueIconToolTip() As String
        Property ActionText() As String
        Property ActionEnabled() As Boolean
        Property ParameterStyle() As ParamStyle
        Property CurrentStatus() As ParamState
        Property ParameterIcon() As Image
        Property StatusIcon() As Image
        Property StatusIconToolTip() As String
        Property ValueIcon() As Image
        Property ItemLocked() As Boolean
        Property ItemVisible() As Boolean
        Property PreEditLock() As PreEditState
#End Region

    End Interface

End Namespace

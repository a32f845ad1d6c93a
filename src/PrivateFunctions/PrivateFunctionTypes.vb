Namespace PrivateFunctions

    ''' <summary>
    ''' Communication with a remote host.
    ''' </summary>
    Public Interface ICommunication
    End Interface

    ''' <summary>
    ''' The application's environment handed to a private function.
    ''' </summary>
    Public Interface IAppEnvironment
    End Interface

    ''' <summary>
    ''' An argument of a private function.
    ''' </summary>
    Public Interface IFunctionArgument
        Sub Attach()
        Sub Detach()
    End Interface

    ''' <summary>
    ''' A control that a private function creates for the user interface.
    ''' </summary>
    Public Interface IExternGUIControl
    End Interface

    ''' <summary>
    ''' Severity of a trace message.
    ''' </summary>
    Public Enum TSeverity
        sevNormal
        Warning
    End Enum

    ''' <summary>
    ''' The action the application is running, as private functions see it.
    ''' </summary>
    Public Enum TCurrentAction
        acNothing
        acDefault
        acFunctionStopped
        acSend
        acReceive
        acLoadApplication
        acSaveApplication
        acUpdateInstanceParameter
    End Enum

End Namespace

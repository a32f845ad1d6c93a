' Describes a function that is identified by module and function name. AttachArgs hands out
' IFunctionArgumentEx objects, and DetachArgs takes such an array back together with a client
' name. Execute runs the function for a client, and Update passes a delegate and an action for a
' client.
Imports Microsoft.VisualBasic
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Xml.Serialization

Imports DTMFuncs = MIDETRA.DTM.PrivateFunctions

Namespace Model.PrivateFunctions

    Public Interface IFunctionDepend

        ReadOnly Property ModuleName() As String
        ReadOnly Property FuncName() As String
        Function AttachArgs() As IFunctionArgumentEx()
        Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx, ByVal astrClient As String)
        Function Execute(ByVal astrClient As String) As Object
        Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean
        Function GetFunctionInfo() As System.Collections.IDictionary
        ReadOnly Property Environment() As DTMFuncs.IAppEnvironment
        Sub RefreshEnvironmentFromAction(ByVal anGlobalAction As CCallContext.eAction)


    End Interface

    ''' <summary>
    ''' Receives ftEvent values, along with whether the change came from external control; the same
    ''' enum is the return type of IFunctionArgumentEx.Detach.
    ''' </summary>
    Public Interface IFunctionNotify

        Enum ftEvent
            ftNothing
            ftArgState
            ftArgValue
        End Enum


        Sub Notify(ByVal anEventId As ftEvent, ByVal abFromExternalControl As Boolean)
    End Interface
End Namespace

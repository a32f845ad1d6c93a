' Extends the data-binding external control contract with read-only access to an IFunctionDepend
' and to the application environment, so private functions can reach both through one control
' object.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Xml.Serialization

Imports DTMFuncs = MIDETRA.DTM.PrivateFunctions
Imports DTMData = MIDETRA.DTM.Model.DataBinding

Namespace Model.PrivateFunctions

    ''' <summary>
    ''' Externe Steuerung für Private Functions
    ''' </summary>
    Public Interface IExternControl
        Inherits DTMData.IExternControl

        ReadOnly Property FunctionDepend() As IFunctionDepend
        ReadOnly Property Environment() As DTMFuncs.IAppEnvironment

    End Interface 'IExternControl

End Namespace

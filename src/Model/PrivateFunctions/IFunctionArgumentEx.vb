' Replaces the base argument's Attach and Detach through Shadows with new signatures: attaching
' takes a user level, and detaching takes a client name and returns an IFunctionNotify.ftEvent.
Imports System.CodeDom.Compiler
Imports System.Security.Permissions
Imports System.Xml.Serialization

Imports DTMFuncs = MIDETRA.DTM.PrivateFunctions

Namespace Model.PrivateFunctions

    Public Interface IFunctionArgumentEx
        Inherits DTMFuncs.IFunctionArgument

        Shadows Sub Attach(ByVal anUserLevel As Integer)
        Shadows Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
    End Interface

End Namespace

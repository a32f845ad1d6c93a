Imports System.CodeDom.Compiler
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports System.Xml.Serialization

Imports DTMFuncs = MIDETRA.DTM.PrivateFunctions


Namespace Model.PrivateFunctions

    ''' <summary>
    ''' Interface, das beim Setzen eines Werts oder beim Auslösen einer Aktion weitere Schritte
    ''' (etwa das Editieren des Werts) erlaubt.
    ''' </summary>
    Public Interface IPreEditHandler

#Region "Properties"

        ''' <summary>
        ''' Write-only: the handler receives the pre-edit lock state, but this interface offers no
        ''' way to read it.
        ''' </summary>
        WriteOnly Property PreEditLock() As DTMFuncs.ParameterControl.PreEditState

#End Region

    End Interface

End Namespace

' Extends the base communication contract with two events: one that carries an integer size, and a
' disconnect event with a Boolean flag for whether the GUI is notified.
Imports System.CodeDom.Compiler
Imports System.Security.Permissions
Imports System.Xml.Serialization
Imports ICS.Libraries.EventLog

Imports DTMSystem = MIDETRA.DTM
Imports DTMFuncs = MIDETRA.DTM.PrivateFunctions

Namespace Model.PrivateFunctions

    Public Interface ICommunicationRemote
        Inherits DTMFuncs.ICommunication

        Event CreateEventStream(ByVal nSize As Integer)
        Event OnDisconnect(ByVal bNotifyGUI As Boolean)
    End Interface 'ICommunicationRemote

End Namespace

' Gives callers the hosted Windows Forms control through the read-only Child property.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports System.Xml.Serialization


Imports DTMData = MIDETRA.DTM.Model.DataBinding
Imports DTMFuncs = MIDETRA.DTM.PrivateFunctions

Namespace Model.PrivateFunctions

    Public Interface IParameterControlHost

        ReadOnly Property Child() As Control

    End Interface
End Namespace

' Read-only view of a group item: whether it is a parameter, the IParameterBinding behind it, and
' its visible, locked, executable and editable flags.
Imports DTMData = MIDETRA.DTM.Model.DataBinding

Namespace Model.PrivateFunctions

    Public Interface IGroupItemBinding

        ReadOnly Property IsParameter() As Boolean
        ReadOnly Property GetParameter() As IParameterBinding
        ReadOnly Property IsVisible() As Boolean
        ReadOnly Property IsLocked() As Boolean
        ReadOnly Property IsExecutable() As Boolean
        ReadOnly Property IsEditable() As Boolean

    End Interface

End Namespace

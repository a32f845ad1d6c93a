' Read-only view of a single parameter for the user interface. It covers the current value with
' its time stamp, default and persistent values, range limits and a value list, labels and help
' texts, style and kind flags, error flags with state and error text, the source, and icon
' indexes. ValidateValue lets a caller test a candidate string before setting it.
Imports DTMData = MIDETRA.DTM.Model.DataBinding
Imports DTMFuncs = MIDETRA.DTM.PrivateFunctions

Namespace Model.PrivateFunctions

    ''' <summary>
    ''' Bindungsinterface für ein einzelnes Parameterobjekt
    ''' </summary>
    Public Interface IParameterBinding

#Region "Properties"

        ReadOnly Property Name() As String
        ReadOnly Property Value() As String
        ReadOnly Property TimeStamp() As Date
        ReadOnly Property DefaultValue() As String
        ReadOnly Property PersistentValue() As String

        ''' <summary>
        ''' All values, including the range limits and the value list, are exposed as strings;
        ''' IsNumeric tells callers whether they are numbers.
        ''' </summary>
        ReadOnly Property RangeCount() As Integer
        ReadOnly Property RangeMaxValues() As List(Of String)
        ReadOnly Property RangeMinValues() As List(Of String)
        Function ValidateValue(ByVal aValue As String) As Boolean
        ReadOnly Property IsOutOfRange() As Boolean

        ReadOnly Property UiLabel() As String
        ReadOnly Property Help() As String
        ReadOnly Property ToolTipText() As String
        ReadOnly Property Unit() As String

        ReadOnly Property Style() As DTMData.ParameterStyle
        ReadOnly Property IsNumeric() As Boolean
        ReadOnly Property TextLength() As Integer
        ReadOnly Property IsExecute() As Boolean
        ReadOnly Property IsAction() As Boolean
        ReadOnly Property ValueList() As List(Of String)

        ReadOnly Property IsCommunicationError() As Boolean
        ReadOnly Property IsDeviceError() As Boolean
        ReadOnly Property IsCommandError() As Boolean
        ReadOnly Property State() As DTMData.ParameterState
        ReadOnly Property StateErrorText() As String

        ReadOnly Property Source() As DTMData.ParameterSource

        ReadOnly Property ValueIconIndex() As Integer
        ReadOnly Property IsInvalidModified() As Boolean

        ReadOnly Property IconIndex() As Integer
        ''' <summary>
        ''' Write-only, so the binding receives an IPreEditHandler from outside but does not hand it
        ''' back through this interface.
        ''' </summary>
        WriteOnly Property PreEditHandler() As IPreEditHandler

#End Region

    End Interface 'IParameterBinding

End Namespace

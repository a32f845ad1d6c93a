Imports System.Globalization

''' <summary>
''' One parameter of the example, and the group item it stands in. The caller's model: it validates
''' a new value against its value list, range or text length and sets State and Source from it.
''' </summary>
Public Class CExampleParameter
    Implements IParameterBinding, IGroupItemBinding

#Region "Fields"
    Private m_Name As String
    ''' <summary>
    ''' Overwritten by the constructor. It is read only through IParameterBinding.Value and written
    ''' only by SetValue.
    ''' </summary>
    Private m_Value As String = String.Empty

    ''' <summary>
    ''' Stays Date.MinValue until the first SetValue, because the constructor does not set it.
    ''' </summary>
    Public TimeStamp As Date = Date.MinValue
    Public DefaultValue As String
    ''' <summary>
    ''' The baseline that SetValue compares against. The constructor sets it to the initial value,
    ''' so a fresh parameter counts as unchanged.
    ''' </summary>
    Public PersistentValue As String
    ''' <summary>
    ''' Paired by index with RangeMaxValues: range i runs from RangeMinValues(i) to
    ''' RangeMaxValues(i), both bounds inclusive. Entries are parsed with the invariant culture, so
    ''' they must look like "0" or "100". RangeMaxValues needs at least as many entries as this
    ''' list.
    ''' </summary>
    Public RangeMinValues As New List(Of String)
    Public RangeMaxValues As New List(Of String)
    ''' <summary>
    ''' Written only by SetValue. The constructor leaves it False even when the initial value would
    ''' fail ValidateValue.
    ''' </summary>
    Public IsOutOfRange As Boolean
    Public UiLabel As String = String.Empty
    Public Help As String = String.Empty
    Public ToolTipText As String = String.Empty
    Public Unit As String = String.Empty
    Public Style As ParameterStyle = ParameterStyle.Value
    Public IsNumeric As Boolean
    ''' <summary>
    ''' Zero or negative means that ValidateValue applies no length limit.
    ''' </summary>
    Public TextLength As Integer
    Public IsExecute As Boolean
    Public IsAction As Boolean
    ''' <summary>
    ''' Nothing by default. When it holds entries, it replaces the numeric and length checks in
    ''' ValidateValue.
    ''' </summary>
    Public ValueList As List(Of String)
    Public IsCommunicationError As Boolean
    Public IsDeviceError As Boolean
    Public IsCommandError As Boolean
    ''' <summary>
    ''' SetValue sets only InvalidValue, Modified or Ok. The error flags above and StateErrorText
    ''' are never changed by it.
    ''' </summary>
    Public State As ParameterState = ParameterState.Ok
    Public StateErrorText As String = String.Empty
    Public Source As ParameterSource = ParameterSource.NotApplicable
    Public ValueIconIndex As Integer = -1
    Public IsInvalidModified As Boolean
    Public IconIndex As Integer = -1
    Public IsVisible As Boolean = True
    Public IsLocked As Boolean
    Public IsExecutable As Boolean
    Public IsEditable As Boolean = True
    ''' <summary>
    ''' The pre-edit handler the host hands in while an edit runs.
    ''' </summary>
    Public PreEditHandler As IPreEditHandler
#End Region

    ''' <summary>
    ''' No validation runs here. State stays Ok and Source stays NotApplicable from their defaults,
    ''' whatever aValue is.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aValue As String)
        m_Name = aName
        m_Value = aValue
        PersistentValue = aValue
    End Sub

    ''' <summary>
    ''' Stores a new value: out of range or list gives InvalidValue, the stored value Ok, any other
    ''' Modified.
    ''' </summary>
    Public Sub SetValue(ByVal aValue As String)
        ' The value is stored even when it fails validation, so the binding shows the rejected
        ' text while IsOutOfRange and State flag it.
        m_Value = aValue
        IsOutOfRange = Not ValidateValue(aValue)
        ' Updated on every call, including calls with an unchanged or rejected value.
        TimeStamp = Date.Now
        ' Source depends only on equality with PersistentValue, not on validity. For example, with
        ' a stored value of "25": "25" gives NotApplicable and Ok, "30" gives Modified and
        ' Modified, and "150" with range 0..100 gives Modified and InvalidValue.
        If aValue = PersistentValue Then
            Source = ParameterSource.NotApplicable
        Else
            Source = ParameterSource.Modified
        End If
        ' An invalid value takes precedence over being modified.
        If IsOutOfRange Then
            State = ParameterState.InvalidValue
        ElseIf Source = ParameterSource.Modified Then
            State = ParameterState.Modified
        Else
            State = ParameterState.Ok
        End If
    End Sub

    ''' <summary>
    ''' The checks apply in order: value list, then number and ranges, then text length. Only the
    ''' first one that applies decides the result.
    ''' </summary>
    Public Function ValidateValue(ByVal aValue As String) As Boolean Implements IParameterBinding.ValidateValue
        ' List(Of String).Contains compares exactly and is case-sensitive, so "auto" fails against
        ' {"Auto", "Manual", "Off"}.
        If ValueList IsNot Nothing AndAlso ValueList.Count > 0 Then Return ValueList.Contains(aValue)
        If IsNumeric Then
            Dim lNumber As Double
            ' NumberStyles.Float with the invariant culture accepts "12.5", " -3 " and "1e2". It
            ' rejects "12,5" and thousands separators.
            If Not Double.TryParse(aValue, NumberStyles.Float, CultureInfo.InvariantCulture, lNumber) Then Return False
            ' A numeric parameter without ranges accepts any number that parses.
            If RangeMinValues.Count = 0 Then Return True
            ' The value passes if it lies in at least one range. With 0..100, "100" passes and
            ' "100.1" fails.
            For i As Integer = 0 To RangeMinValues.Count - 1
                If lNumber >= Double.Parse(RangeMinValues(i), CultureInfo.InvariantCulture) AndAlso _
                   lNumber <= Double.Parse(RangeMaxValues(i), CultureInfo.InvariantCulture) Then Return True
            Next
            Return False
        End If
        ' A non-numeric parameter without a list passes when there is no limit or its length is
        ' within the limit. When TextLength is above zero, aValue must not be Nothing.
        Return TextLength <= 0 OrElse aValue.Length <= TextLength
    End Function

#Region "IParameterBinding, IGroupItemBinding"
    ''' <summary>
    ''' These explicit implementations read the public fields directly, so a field set in the
    ''' example code is seen by the binding on its next read.
    ''' </summary>
    Private ReadOnly Property IParameterBinding_Name() As String Implements IParameterBinding.Name
        Get
            Return m_Name
        End Get
    End Property

    Private ReadOnly Property IParameterBinding_Value() As String Implements IParameterBinding.Value
        Get
            Return m_Value
        End Get
    End Property

    Private ReadOnly Property IParameterBinding_RangeCount() As Integer Implements IParameterBinding.RangeCount
        Get
            Return RangeMinValues.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy. Changes made through the binding therefore alter the
    ''' ranges that ValidateValue uses.
    ''' </summary>
    Private ReadOnly Property IParameterBinding_RangeMinValues() As List(Of String) Implements IParameterBinding.RangeMinValues
        Get
            Return RangeMinValues
        End Get
    End Property

    Private ReadOnly Property IParameterBinding_RangeMaxValues() As List(Of String) Implements IParameterBinding.RangeMaxValues
        Get
            Return RangeMaxValues
        End Get
    End Property

    Private ReadOnly Property IParameterBinding_IsOutOfRange() As Boolean Implements IParameterBinding.IsOutOfRange
        Get
            Return IsOutOfRange
        End Get
    End Property

    ''' <summary>
    ''' The binding side can hand a handler in but cannot read it back through this interface. The
    ''' handler is kept in the public field.
    ''' </summary>
    Private WriteOnly Property IParameterBinding_PreEditHandler() As IPreEditHandler Implements IParameterBinding.PreEditHandler
        Set(ByVal value As IPreEditHandler)
            PreEditHandler = value
        End Set
    End Property

    ''' <summary>
    ''' The answer is always True, and GetParameter returns Me, so each group item of this class is
    ''' its own parameter.
    ''' </summary>
    Private ReadOnly Property IGroupItemBinding_IsParameter() As Boolean Implements IGroupItemBinding.IsParameter
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property IGroupItemBinding_GetParameter() As IParameterBinding Implements IGroupItemBinding.GetParameter
        Get
            Return Me
        End Get
    End Property

        Private ReadOnly Property IParameterBinding_TimeStamp() As Date Implements IParameterBinding.TimeStamp
            Get
                Return TimeStamp
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_DefaultValue() As String Implements IParameterBinding.DefaultValue
            Get
                Return DefaultValue
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_PersistentValue() As String Implements IParameterBinding.PersistentValue
            Get
                Return PersistentValue
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_UiLabel() As String Implements IParameterBinding.UiLabel
            Get
                Return UiLabel
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_Help() As String Implements IParameterBinding.Help
            Get
                Return Help
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_ToolTipText() As String Implements IParameterBinding.ToolTipText
            Get
                Return ToolTipText
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_Unit() As String Implements IParameterBinding.Unit
            Get
                Return Unit
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_Style() As ParameterStyle Implements IParameterBinding.Style
            Get
                Return Style
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_IsNumeric() As Boolean Implements IParameterBinding.IsNumeric
            Get
                Return IsNumeric
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_TextLength() As Integer Implements IParameterBinding.TextLength
            Get
                Return TextLength
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_IsExecute() As Boolean Implements IParameterBinding.IsExecute
            Get
                Return IsExecute
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_IsAction() As Boolean Implements IParameterBinding.IsAction
            Get
                Return IsAction
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_ValueList() As List(Of String) Implements IParameterBinding.ValueList
            Get
                Return ValueList
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_IsCommunicationError() As Boolean Implements IParameterBinding.IsCommunicationError
            Get
                Return IsCommunicationError
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_IsDeviceError() As Boolean Implements IParameterBinding.IsDeviceError
            Get
                Return IsDeviceError
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_IsCommandError() As Boolean Implements IParameterBinding.IsCommandError
            Get
                Return IsCommandError
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_State() As ParameterState Implements IParameterBinding.State
            Get
                Return State
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_StateErrorText() As String Implements IParameterBinding.StateErrorText
            Get
                Return StateErrorText
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_Source() As ParameterSource Implements IParameterBinding.Source
            Get
                Return Source
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_ValueIconIndex() As Integer Implements IParameterBinding.ValueIconIndex
            Get
                Return ValueIconIndex
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_IsInvalidModified() As Boolean Implements IParameterBinding.IsInvalidModified
            Get
                Return IsInvalidModified
            End Get
        End Property

        Private ReadOnly Property IParameterBinding_IconIndex() As Integer Implements IParameterBinding.IconIndex
            Get
                Return IconIndex
            End Get
        End Property

        Private ReadOnly Property IGroupItemBinding_IsVisible() As Boolean Implements IGroupItemBinding.IsVisible
            Get
                Return IsVisible
            End Get
        End Property

        Private ReadOnly Property IGroupItemBinding_IsLocked() As Boolean Implements IGroupItemBinding.IsLocked
            Get
                Return IsLocked
            End Get
        End Property

        Private ReadOnly Property IGroupItemBinding_IsExecutable() As Boolean Implements IGroupItemBinding.IsExecutable
            Get
                Return IsExecutable
            End Get
        End Property

        Private ReadOnly Property IGroupItemBinding_IsEditable() As Boolean Implements IGroupItemBinding.IsEditable
            Get
                Return IsEditable
            End Get
        End Property
#End Region

End Class

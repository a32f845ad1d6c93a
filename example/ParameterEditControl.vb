''' <summary>
''' A minimal parameter control: label, value box or list, unit, status icon and action button. It
''' raises StartEdit when the value box is entered, ValueChanged as the value changes, EndEdit when
''' the box is left and ElementClicked when the button is clicked.
''' </summary>
Public Class ParameterEditControl
    Inherits UserControl
    Implements IParameterControl

    ''' <summary>
    ''' The id given at construction, returned unchanged through IParameterControl.ParameterId.
    ''' </summary>
    Private m_ParameterId As String
    Private m_Label As New Label With {.Width = 120, .TextAlign = ContentAlignment.MiddleLeft}
    Private m_ValueBox As New ComboBox With {.Width = 110}
    Private m_Unit As New Label With {.Width = 40, .TextAlign = ContentAlignment.MiddleLeft}
    Private m_StatusIcon As New PictureBox With {.Size = New Size(16, 16)}
    ''' <summary>
    ''' Hidden until ActionText receives a non-empty text.
    ''' </summary>
    Private m_Action As New Button With {.Width = 70, .Visible = False}
    Private m_ToolTip As New ToolTip
    ''' <summary>
    ''' True while code writes to the value box, so that OnValueBoxChanged ignores those writes.
    ''' </summary>
    Private m_Updating As Boolean
    ''' <summary>
    ''' The last text reported or written from the model. It lets one change that raises both
    ''' TextChanged and SelectedIndexChanged be reported only once.
    ''' </summary>
    Private m_ReportedValue As String = String.Empty
    Private m_IsInEditMode As Boolean
    ''' <summary>
    ''' Set by any reported change and cleared only by the Value setter. FinishEditing leaves it
    ''' set, so it stays True after an edit until the model writes Value again.
    ''' </summary>
    Private m_ValueIsChanged As Boolean
    ''' <summary>
    ''' ParameterStyle, CurrentStatus and PreEditLock are only stored and returned; nothing in this
    ''' control reacts to them.
    ''' </summary>
    Private m_ParameterStyle As ParamStyle
    Private m_CurrentStatus As ParamState
    Private m_PreEditLock As PreEditState

    Public Event StartEdit As CancelEventHandler Implements IParameterControl.StartEdit
    Public Event ValueChanged As EventHandler Implements IParameterControl.ValueChanged
    Public Event EndEdit As EventHandler(Of ChangedEventArgs) Implements IParameterControl.EndEdit
    Public Event ElementClicked As EventHandler(Of ElementEventArgs) Implements IParameterControl.ElementClicked

    ''' <summary>
    ''' The next control bound to a parameter in the same place, or Nothing.
    ''' </summary>
    Public NextConsumer As IParameterControl
    Public HideInParameterGrid As Boolean

    ''' <summary>
    ''' The size of 380 by 28 fits one row of parts laid out below.
    ''' </summary>
    Public Sub New(ByVal aParameterId As String)
        m_ParameterId = aParameterId
        Me.Size = New Size(380, 28)
        Dim lLeft As Integer = 0
        ' The parts are placed left to right with a 4-pixel gap: label at 0, value box at 124,
        ' unit at 238, icon at 282 and button at 302. The button ends at 372, inside the 380-pixel
        ' width.
        For Each lPart As Control In New Control() {m_Label, m_ValueBox, m_Unit, m_StatusIcon, m_Action}
            lPart.Location = New Point(lLeft, 3)
            lLeft += lPart.Width + 4
            Me.Controls.Add(lPart)
        Next
        ' Entering the box starts an edit and leaving it ends the edit without cancelling. Both
        ' change events share one handler, which removes duplicates.
        AddHandler m_ValueBox.Enter, Sub(s, e) BeginEdit()
        AddHandler m_ValueBox.Leave, Sub(s, e) FinishEditing(False)
        AddHandler m_ValueBox.TextChanged, AddressOf OnValueBoxChanged
        AddHandler m_ValueBox.SelectedIndexChanged, AddressOf OnValueBoxChanged
        ' The click is raised whether or not an edit is running.
        AddHandler m_Action.Click, Sub(s, e) RaiseEvent ElementClicked(Me, New ElementEventArgs(CtlElement.ActionButton))
    End Sub

#Region "Editing"
    Private Sub BeginEdit()
        ' Repeated Enter events or SetEditValue calls therefore raise StartEdit only once per
        ' edit.
        If m_IsInEditMode Then Return
        Dim e As New CancelEventArgs
        RaiseEvent StartEdit(Me, e)
        ' A handler that sets Cancel keeps the control out of edit mode, and the next Enter asks
        ' again.
        m_IsInEditMode = Not e.Cancel
    End Sub

    ''' <summary>
    ''' A list raises SelectedIndexChanged, a free value TextChanged; one change is reported once.
    ''' </summary>
    Private Sub OnValueBoxChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Writes from the model and repeats of the same text are ignored. For example, picking
        ' "Manual" raises SelectedIndexChanged and TextChanged; the first reports it, and the
        ' second finds the text equal to m_ReportedValue. This check does not depend on edit mode.
        If m_Updating OrElse m_ValueBox.Text = m_ReportedValue Then Return
        m_ReportedValue = m_ValueBox.Text
        m_ValueIsChanged = True
        RaiseEvent ValueChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Puts a value into the box as if typed; the edit starts first unless it is running.
    ''' </summary>
    Public Sub SetEditValue(ByVal aValue As String) Implements IParameterControl.SetEditValue
        ' If StartEdit is cancelled, the value is dropped. If the edit runs, m_Updating is False,
        ' so the write is reported through OnValueBoxChanged like a typed change.
        BeginEdit()
        If m_IsInEditMode Then m_ValueBox.Text = aValue
    End Sub

    ''' <summary>
    ''' Ends a running edit; a cancelled one reports no change.
    ''' </summary>
    Public Sub FinishEditing(ByVal abCancel As Boolean) Implements IParameterControl.FinishEditing
        ' Without a running edit, nothing is raised, so a Leave with no edit or a second call does
        ' nothing.
        If Not m_IsInEditMode Then Return
        ' Cleared before EndEdit is raised, so handlers already see IsInEditMode as False.
        m_IsInEditMode = False
        RaiseEvent EndEdit(Me, New ChangedEventArgs(m_ValueIsChanged AndAlso Not abCancel))
    End Sub

    ''' <summary>
    ''' Setting it from the model resets ValueIsChanged.
    ''' </summary>
    Public Property Value() As String Implements IParameterControl.Value
        Get
            Return m_ValueBox.Text
        End Get
        Set(ByVal value As String)
            ' The write is wrapped in m_Updating so that it is not reported. m_ReportedValue is
            ' read back from the box afterwards, so it matches the text the box actually holds.
            ' This setter does not end a running edit.
            m_Updating = True
            m_ValueBox.Text = value
            m_ReportedValue = m_ValueBox.Text
            m_Updating = False
            m_ValueIsChanged = False
        End Set
    End Property

    Public ReadOnly Property IsInEditMode() As Boolean Implements IParameterControl.IsInEditMode
        Get
            Return m_IsInEditMode
        End Get
    End Property

    Public ReadOnly Property ValueIsChanged() As Boolean Implements IParameterControl.ValueIsChanged
        Get
            Return m_ValueIsChanged
        End Get
    End Property
#End Region

#Region "IParameterControl"
    Private ReadOnly Property IParameterControl_ParameterId() As String Implements IParameterControl.ParameterId
        Get
            Return m_ParameterId
        End Get
    End Property

    Private ReadOnly Property IParameterControl_NextConsumer() As IParameterControl Implements IParameterControl.NextConsumer
        Get
            Return NextConsumer
        End Get
    End Property

    Private ReadOnly Property IParameterControl_HideInParameterGrid() As Boolean Implements IParameterControl.HideInParameterGrid
        Get
            Return HideInParameterGrid
        End Get
    End Property

    Private ReadOnly Property RawValueNeeded() As Boolean Implements IParameterControl.RawValueNeeded
        Get
            Return False
        End Get
    End Property

    Public Property ValueList() As String() Implements IParameterControl.ValueList
        Get
            Return m_ValueBox.Items.Cast(Of String)().ToArray()
        End Get
        Set(ByVal value As String())
            ' The text is saved and restored because Items.Clear would otherwise lose it. Any
            ' array, even an empty one, makes the box DropDownList; Nothing makes it free-text
            ' DropDown. m_Updating hides the change events that Clear and the restore raise.
            m_Updating = True
            Dim lText As String = m_ValueBox.Text
            m_ValueBox.Items.Clear()
            If value IsNot Nothing Then m_ValueBox.Items.AddRange(value)
            m_ValueBox.DropDownStyle = If(value Is Nothing, ComboBoxStyle.DropDown, ComboBoxStyle.DropDownList)
            m_ValueBox.Text = lText
            m_Updating = False
        End Set
    End Property

    Public Property ValueMaxLength() As Integer Implements IParameterControl.ValueMaxLength
        Get
            Return m_ValueBox.MaxLength
        End Get
        Set(ByVal value As Integer)
            ' A negative value becomes 0, which the ComboBox treats as no limit.
            m_ValueBox.MaxLength = Math.Max(value, 0)
        End Set
    End Property

    Public Property LabelText() As String Implements IParameterControl.LabelText
        Get
            Return m_Label.Text
        End Get
        Set(ByVal value As String)
            m_Label.Text = value
        End Set
    End Property

    Public Property UnitText() As String Implements IParameterControl.UnitText
        Get
            Return m_Unit.Text
        End Get
        Set(ByVal value As String)
            m_Unit.Text = value
        End Set
    End Property

    Public Property HelpText() As String Implements IParameterControl.HelpText
        Get
            ' The help text is the tooltip of the label.
            Return m_ToolTip.GetToolTip(m_Label)
        End Get
        Set(ByVal value As String)
            m_ToolTip.SetToolTip(m_Label, value)
        End Set
    End Property

    Public Property ValueToolTip() As String Implements IParameterControl.ValueToolTip
        Get
            Return m_ToolTip.GetToolTip(m_ValueBox)
        End Get
        Set(ByVal value As String)
            m_ToolTip.SetToolTip(m_ValueBox, value)
        End Set
    End Property

    ''' <summary>
    ''' The value icon is not shown, so its tooltip goes to the unit.
    ''' </summary>
    Public Property ValueIconToolTip() As String Implements IParameterControl.ValueIconToolTip
        Get
            Return m_ToolTip.GetToolTip(m_Unit)
        End Get
        Set(ByVal value As String)
            m_ToolTip.SetToolTip(m_Unit, value)
        End Set
    End Property

    ''' <summary>
    ''' An action text shows the action button.
    ''' </summary>
    Public Property ActionText() As String Implements IParameterControl.ActionText
        Get
            Return m_Action.Text
        End Get
        Set(ByVal value As String)
            m_Action.Text = value
            ' Nothing or an empty text hides the button.
            m_Action.Visible = Not String.IsNullOrEmpty(value)
        End Set
    End Property

    Public Property ActionEnabled() As Boolean Implements IParameterControl.ActionEnabled
        Get
            Return m_Action.Enabled
        End Get
        Set(ByVal value As Boolean)
            m_Action.Enabled = value
        End Set
    End Property

    Public Property ParameterStyle() As ParamStyle Implements IParameterControl.ParameterStyle
        Get
            Return m_ParameterStyle
        End Get
        Set(ByVal value As ParamStyle)
            m_ParameterStyle = value
        End Set
    End Property

    Public Property CurrentStatus() As ParamState Implements IParameterControl.CurrentStatus
        Get
            Return m_CurrentStatus
        End Get
        Set(ByVal value As ParamState)
            m_CurrentStatus = value
        End Set
    End Property

    Public Property ParameterIcon() As Image Implements IParameterControl.ParameterIcon
        Get
            Return m_Label.Image
        End Get
        Set(ByVal value As Image)
            m_Label.Image = value
        End Set
    End Property

    Public Property StatusIcon() As Image Implements IParameterControl.StatusIcon
        Get
            Return m_StatusIcon.Image
        End Get
        Set(ByVal value As Image)
            m_StatusIcon.Image = value
        End Set
    End Property

    Public Property StatusIconToolTip() As String Implements IParameterControl.StatusIconToolTip
        Get
            Return m_ToolTip.GetToolTip(m_StatusIcon)
        End Get
        Set(ByVal value As String)
            m_ToolTip.SetToolTip(m_StatusIcon, value)
        End Set
    End Property

    ''' <summary>
    ''' The value icon stands behind the text of the value box.
    ''' </summary>
    Public Property ValueIcon() As Image Implements IParameterControl.ValueIcon
        Get
            Return m_ValueBox.BackgroundImage
        End Get
        Set(ByVal value As Image)
            m_ValueBox.BackgroundImage = value
        End Set
    End Property

    Public Property ItemLocked() As Boolean Implements IParameterControl.ItemLocked
        Get
            ' Only the value box is disabled; the action button keeps its own ActionEnabled state.
            Return Not m_ValueBox.Enabled
        End Get
        Set(ByVal value As Boolean)
            m_ValueBox.Enabled = Not value
        End Set
    End Property

    Public Property ItemVisible() As Boolean Implements IParameterControl.ItemVisible
        Get
            Return Me.Visible
        End Get
        Set(ByVal value As Boolean)
            ' Hides the whole row, not only the value box.
            Me.Visible = value
        End Set
    End Property

    Public Property PreEditLock() As PreEditState Implements IParameterControl.PreEditLock
        Get
            Return m_PreEditLock
        End Get
        Set(ByVal value As PreEditState)
            m_PreEditLock = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The parts show the control's context menu, so a right click anywhere opens it.
    ''' </summary>
    Protected Overrides Sub OnContextMenuChanged(ByVal e As EventArgs)
        MyBase.OnContextMenuChanged(e)
        ' Only the current direct children receive the menu. A part added later keeps its own menu
        ' until the menu is changed again.
        For Each lPart As Control In Me.Controls
            lPart.ContextMenu = Me.ContextMenu
        Next
    End Sub

End Class

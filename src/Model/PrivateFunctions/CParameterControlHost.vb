' Binds parameter controls found inside a WinForms container to parameter group items and passes
' their edits on to a notification originator. Init or ScanContainer first unhooks any earlier
' controls. It then walks the control tree, including consumer chains and nested hosts, and hooks
' events and a context menu on every control with a nonempty ParameterId. Each such control is
' wrapped in a ControlRoot, which finds its group item by ParameterId in the shared _GroupItems
' dictionary. Edit events go through the originator for pre-edit checks and value commits, while
' UpdateData pushes labels, states, values and icons back into the controls. Group items must be
' set before scanning, because the scan ends with a full update.
Imports ICS.Libraries.ProcessModel

Imports MIDETRA.DTM.Model.DataBinding
Imports MIDETRA.DTM.Model.GUI
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions.ParameterControl
Imports System.Drawing

Namespace Model.PrivateFunctions
  Public Class CParameterControlHost

#Region "Private member variables of CParameterControlHost"

    Private _Originator As INotificationBinding ' Reference to caller to write trace messages

    Private _ConfigurationEntries As Hashtable

    ''' <summary>
    ''' One ControlRoot per hooked control, in scan order; cleared by Close.
    ''' </summary>
    Private _ParameterControls As List(Of ControlRoot)
    ''' <summary>
    ''' Group items keyed by parameter Name; every ControlRoot holds this same dictionary, so later
    ''' updates reach them without a rescan.
    ''' </summary>
    Private _GroupItems As Dictionary(Of String, IGroupItemBinding)
    ''' <summary>
    ''' Supplies texts, images and context menu entries, built from the image lists given to the
    ''' constructor.
    ''' </summary>
    Private _ParStateProvider As ParameterStateProvider

    ' The parameterized control connects to a remote host.
    Private _CommunicationSet As Boolean  ' True when communication is set.

#End Region

#Region "Construction of a CParameterControlHost"

    ''' <summary>
    ''' Only the originator is checked for Nothing; the image lists go straight to the
    ''' ParameterStateProvider and the configuration table is kept as given.
    ''' </summary>
    Public Sub New(aOriginator As INotificationBinding,
                   aStatusImageList As Dictionary(Of ParameterState, Image),
                   aSourceImageList As Dictionary(Of ParameterSource, Image),
                   aValueImageList As Dictionary(Of String, Icon),
                   aConfigurationEntries As Hashtable)
      If aOriginator Is Nothing Then Throw New ArgumentNullException("aOriginator")

      _Originator = aOriginator

      _ConfigurationEntries = aConfigurationEntries

      _ParameterControls = New List(Of ControlRoot)
      _GroupItems = New Dictionary(Of String, IGroupItemBinding)

      _ParStateProvider = New ParameterStateProvider(aOriginator, aStatusImageList, aSourceImageList, aValueImageList)
      _CommunicationSet = False
    End Sub

    ''' <summary>
    ''' Supplies an empty configuration table.
    ''' </summary>
    Public Sub New(aOriginator As INotificationBinding,
                   aStatusImageList As Dictionary(Of ParameterState, Image),
                   aSourceImageList As Dictionary(Of ParameterSource, Image),
                   aValueImageList As Dictionary(Of String, Icon))
      Me.New(aOriginator, aStatusImageList, aSourceImageList, aValueImageList, New Hashtable)
    End Sub

#End Region ' Construction of a CParameterControlHost

#Region "Handling of the EVENTS of the ParameterControls"

    ''' <summary>
    ''' Registers the ControlRoot as the parameter's pre-edit handler, so PreEditLock can be set on
    ''' this control through the parameter, and cancels the edit unless DoPreEdit approves. If an
    ''' earlier handler already cancelled, nothing is done and the handler stays unset.
    ''' </summary>
    Private Sub OnStartEdit(sender As Object, e As CancelEventArgs)
      If e.Cancel Then Exit Sub ' Failed before, so do nothing
      If Not TypeOf sender Is IParameterControl Then Exit Sub
      Dim Ctl As IParameterControl = DirectCast(sender, IParameterControl)

      Dim CR As ControlRoot = FindControlRoot(Ctl)
      If CR Is Nothing Then Exit Sub

      Dim Param As IParameterBinding = CR.Parameter
      If Param Is Nothing Then Exit Sub
      Param.PreEditHandler = CR

      If _Originator.DoPreEdit(Param) Then Exit Sub
      e.Cancel = True
    End Sub

    ''' <summary>
    ''' Runs on each value change during editing. The status icon always reflects the new,
    ''' uncommitted value.
    ''' </summary>
    Private Sub OnValueChanged(sender As Object, e As System.EventArgs)
      If Not TypeOf sender Is IParameterControl Then Exit Sub
      Dim Ctl As IParameterControl = DirectCast(sender, IParameterControl)

      Dim CR As ControlRoot = FindControlRoot(Ctl)
      If CR Is Nothing Then Exit Sub

      Dim Param As IParameterBinding = CR.Parameter
      If Param Is Nothing Then Exit Sub

      UpdateValueStatus(Ctl, Param)

      'Nur für Parameter, die keine freien Werte sind, gibt es direkte Folgen der ValueChanged-Action
      If Param.Style = ParameterStyle.Value Then Exit Sub

      ' Parameters of style Value are committed only at EndEdit; all other styles are committed on
      ' each change.
      SetChangedParameterValue(Param, Ctl.Value)
    End Sub

    ''' <summary>
    ''' Clears the pre-edit handler set in OnStartEdit. A changed edit is committed through the
    ''' originator; an unchanged one gets a full update, so the control shows the bound value again.
    ''' </summary>
    Private Sub OnEndEdit(sender As Object, e As ChangedEventArgs)
      If Not TypeOf sender Is IParameterControl Then Exit Sub
      Dim Ctl As IParameterControl = DirectCast(sender, IParameterControl)

      Dim CR As ControlRoot = FindControlRoot(Ctl)
      If CR Is Nothing Then Exit Sub

      Dim Param As IParameterBinding = CR.Parameter
      If Param Is Nothing Then Exit Sub
      Param.PreEditHandler = Nothing

      ' Changes that business logic makes invisibly are not reported to the user here.
      If e.Changed Then
        SetChangedParameterValue(Param, Ctl.Value)
      Else
        UpdateControl(Ctl, UpdateDataAction.UpdateAll)
      End If
    End Sub

    'Note: unique handling of elements of a parameterized control
    Private Sub OnElementClick(sender As Object, e As ElementEventArgs)
      If Not TypeOf sender Is IParameterControl Then Exit Sub
      Dim Ctl As IParameterControl = DirectCast(sender, IParameterControl)

      Dim CR As ControlRoot = FindControlRoot(Ctl)
      If CR Is Nothing Then Exit Sub

      Dim Param As IParameterBinding = CR.Parameter
      If Param Is Nothing Then Exit Sub
      ' Only clicks on the action button of action or execute parameters reach DoParameterAction;
      ' clicks on any other element are ignored.
      If Not (e.Element = CtlElement.ActionButton) Then Exit Sub

      If Not (Param.IsAction OrElse Param.IsExecute) Then Exit Sub

      ' This call is also responsible for parameterized actions
      _Originator.DoParameterAction(Param)
    End Sub

#Region "Context menu of a parameter control"

    ''' <summary>
    ''' The menu is created empty in ScanControl and is filled on each Popup from the control's
    ''' current group item; the five handlers passed here serve the items the provider builds.
    ''' </summary>
    Private Sub OnContextMenuOpening(sender As Object, e As EventArgs)
      If Not TypeOf sender Is ContextMenu Then Exit Sub

      Dim Menu As ContextMenu = DirectCast(sender, ContextMenu)

      Dim Ctl As IParameterControl = GetParameterControlOwner(Menu)
      If Ctl Is Nothing Then Exit Sub

      Dim CR As ControlRoot = FindControlRoot(Ctl)
      If CR Is Nothing Then Exit Sub

      _ParStateProvider.BuildContextMenu(Menu, CR.NodeItem, _
                       New System.EventHandler(AddressOf OnMenuHelp_Click), _
                       New System.EventHandler(AddressOf OnMenuDef_Click), _
                       New System.EventHandler(AddressOf OnMenuPers_Click), _
                       New System.EventHandler(AddressOf OnMenuMin_Click), _
                       New System.EventHandler(AddressOf OnMenuMax_Click))
    End Sub

    ''' <summary>
    ''' Shows the control's help text as a popup. The x position follows the mouse, and the y
    ''' position is just below the control, converted to screen coordinates through the parent. For
    ''' a control with Top 40 and Height 20, the parent-relative y is 60 before conversion.
    ''' </summary>
    Private Sub OnMenuHelp_Click(sender As Object, e As EventArgs)
      If Not TypeOf sender Is MenuItem Then Exit Sub

      Dim MItem As MenuItem = DirectCast(sender, MenuItem)

      Dim Menu As ContextMenu = MItem.GetContextMenu
      If Menu Is Nothing Then Exit Sub

      Dim Ctl As IParameterControl = GetParameterControlOwner(Menu)
      If Ctl Is Nothing Then Exit Sub


      Dim OwnerCtl As Control = DirectCast(Ctl, Control)
      Dim ParentCtl As Control = OwnerCtl.Parent
      Dim ShowLoc As Point = New Point(OwnerCtl.Left, OwnerCtl.Top + OwnerCtl.Height)
      Dim PopupLoc As Point = ParentCtl.PointToScreen(ShowLoc)

      Help.ShowPopup(Menu.SourceControl, Ctl.HelpText, New Point(Control.MousePosition.X, PopupLoc.Y))
    End Sub

    ''' <summary>
    ''' Puts the parameter's default value into the control through SetEditValue instead of writing
    ''' the parameter directly.
    ''' </summary>
    Private Sub OnMenuDef_Click(sender As Object, e As EventArgs)
      If Not TypeOf sender Is MenuItem Then Exit Sub

      Dim MItem As MenuItem = DirectCast(sender, MenuItem)

      Dim Menu As ContextMenu = MItem.GetContextMenu
      If Menu Is Nothing Then Exit Sub

      Dim Ctl As IParameterControl = GetParameterControlOwner(Menu)
      If Ctl Is Nothing Then Exit Sub

      Dim CR As ControlRoot = FindControlRoot(Ctl)
      If CR Is Nothing Then Exit Sub
      Dim Param As IParameterBinding = CR.Parameter
      If Param Is Nothing Then Exit Sub

      Ctl.SetEditValue(Param.DefaultValue)
    End Sub

    ''' <summary>
    ''' Puts the parameter's persistent value into the control through SetEditValue, like the
    ''' default value above.
    ''' </summary>
    Private Sub OnMenuPers_Click(sender As Object, e As EventArgs)
      If Not TypeOf sender Is MenuItem Then Exit Sub

      Dim MItem As MenuItem = DirectCast(sender, MenuItem)

      Dim Menu As ContextMenu = MItem.GetContextMenu
      If Menu Is Nothing Then Exit Sub

      Dim Ctl As IParameterControl = GetParameterControlOwner(Menu)
      If Ctl Is Nothing Then Exit Sub

      Dim CR As ControlRoot = FindControlRoot(Ctl)
      If CR Is Nothing Then Exit Sub
      Dim Param As IParameterBinding = CR.Parameter
      If Param Is Nothing Then Exit Sub

      Ctl.SetEditValue(Param.PersistentValue)
    End Sub

    ''' <summary>
    ''' The range index is carried by the first item of the clicked item's parent menu. When that
    ''' item is hidden, its text is parsed as the index; otherwise the index is 0, and unparsable
    ''' text also leaves 0. For example, a hidden first item "2" with RangeCount 3 makes Max set
    ''' RangeMaxValues(2); with RangeCount 2 the click does nothing.
    ''' </summary>
    Private Sub HandleMenuRangeClick(sender As Object, e As EventArgs, bMaxNotMin As Boolean)
      If Not TypeOf sender Is MenuItem Then Exit Sub

      Dim MItem As MenuItem = DirectCast(sender, MenuItem)

      Dim Menu As ContextMenu = MItem.GetContextMenu
      If Menu Is Nothing Then Exit Sub

      Dim Ctl As IParameterControl = GetParameterControlOwner(Menu)
      If Ctl Is Nothing Then Exit Sub

      Dim CR As ControlRoot = FindControlRoot(Ctl)
      If CR Is Nothing Then Exit Sub
      Dim Param As IParameterBinding = CR.Parameter
      If Param Is Nothing Then Exit Sub

      Dim Items As Menu.MenuItemCollection = MItem.Parent.MenuItems
      Dim nRangeIdx As Integer = 0
      If Not Items.Item(0).Visible Then
        Try
          nRangeIdx = CInt(Items(0).Text)
        Catch exc As Exception
        End Try
      End If

      If nRangeIdx < 0 OrElse nRangeIdx >= Param.RangeCount Then Exit Sub

      If bMaxNotMin Then
        Ctl.SetEditValue(Param.RangeMaxValues(nRangeIdx))
      Else
        Ctl.SetEditValue(Param.RangeMinValues(nRangeIdx))
      End If
    End Sub

    Private Sub OnMenuMin_Click(sender As Object, e As EventArgs)
      HandleMenuRangeClick(sender, e, False)
    End Sub

    Private Sub OnMenuMax_Click(sender As Object, e As EventArgs)
      HandleMenuRangeClick(sender, e, True)
    End Sub

    ''' <summary>
    ''' The menu's SourceControl may be the parameter control itself or a direct child of it, so one
    ''' parent level is also checked; any deeper nesting yields Nothing.
    ''' </summary>
    Private Function GetParameterControlOwner(aContextMenu As ContextMenu) As IParameterControl
      If aContextMenu Is Nothing Then Throw New ArgumentNullException
      Dim Ctl As Control = aContextMenu.SourceControl
      If Not TypeOf Ctl Is IParameterControl Then
        Ctl = Ctl.Parent
        If Not TypeOf Ctl Is IParameterControl Then Return Nothing
      End If
      Return DirectCast(Ctl, IParameterControl)
    End Function

#End Region ' Context menu of a parameter control

#End Region ' Handling of the EVENTS of the ParameterControls

#Region "Internal handling of ParameterControls"

    ''' <summary>
    ''' Pairs one parameter control with the host's shared group item dictionary and looks up its
    ''' parameter on each access, so dictionary updates take effect without rebuilding roots. It
    ''' also acts as the IPreEditHandler, passing the lock state on to the control.
    ''' </summary>
    Private Class ControlRoot
      Implements IPreEditHandler

      Private _ParameterControl As IParameterControl
      Private _NodeItems As Dictionary(Of String, IGroupItemBinding)
      ''' <summary>
      ''' Has no effect after Close, once the control reference is cleared.
      ''' </summary>
      Private WriteOnly Property PreEditLock As PreEditState Implements IPreEditHandler.PreEditLock
        Set(value As PreEditState)
          If _ParameterControl IsNot Nothing Then _ParameterControl.PreEditLock = value
        End Set
      End Property

      Public Sub New(aParameterControl As IParameterControl, aNodeItems As Dictionary(Of String, IGroupItemBinding))
        If aParameterControl Is Nothing Then Throw New ArgumentNullException("aParameterControl")
        If aNodeItems Is Nothing Then Throw New ArgumentNullException("aNodeItems")

        _ParameterControl = aParameterControl
        _NodeItems = aNodeItems
      End Sub

      ''' <summary>
      ''' After this, Ctl, NodeItem and Parameter all return Nothing.
      ''' </summary>
      Public Sub Close()
        _ParameterControl = Nothing
        _NodeItems = Nothing
      End Sub

      Public ReadOnly Property Ctl As IParameterControl
        Get
          Return _ParameterControl
        End Get
      End Property

      Public ReadOnly Property Parameter As IParameterBinding
        Get
          Dim GIB As IGroupItemBinding = Me.NodeItem
          If Not GIB Is Nothing Then Return GIB.GetParameter
          Return Nothing
        End Get
      End Property

      ''' <summary>
      ''' Looks up by the control's ParameterId, while the dictionary is keyed by parameter Name
      ''' (see UpdateGroupItems), so a control binds only when both strings are equal.
      ''' </summary>
      Public ReadOnly Property NodeItem As IGroupItemBinding
        Get
          Dim NI As IGroupItemBinding = Nothing
          If Not _ParameterControl Is Nothing Then
            Dim Successful As Boolean
            Successful = _NodeItems.TryGetValue(_ParameterControl.ParameterId, NI)
            If Successful Then Return NI
          End If
          Return Nothing
        End Get
      End Property

    End Class ' ControlRoot

    ''' <summary>
    ''' Linear search by reference identity. Controls not hooked by the last scan give Nothing,
    ''' which every event handler treats as a reason to ignore the event.
    ''' </summary>
    Private Function FindControlRoot(aCtl As IParameterControl) As ControlRoot
      For Each CR As ControlRoot In _ParameterControls
        If CR.Ctl Is aCtl Then Return CR
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Recursively walks the children of aControl. A parameter control starts a chain followed
    ''' through NextConsumer. Each link with a nonempty ParameterId gets its events hooked, a new
    ''' ContextMenu and a ControlRoot; links with an empty id are skipped, but the chain continues.
    ''' The children of a parameter control are not scanned. A host is entered through its Child,
    ''' and any other control through its own children.
    ''' </summary>
    Private Sub ScanControl(aControl As Control)
      Dim ChildCtl As Control
      For Each ChildCtl In aControl.Controls
        If TypeOf ChildCtl Is IParameterControl Then
          ' A container has been detected, unpack all
          ' parameter controls in the chain of consumers
          Dim ParamCtl As IParameterControl = CType(ChildCtl, IParameterControl)
          Do
            If ParamCtl.ParameterId <> "" Then
              ' Handling of the EVENTS of the ParameterControls
              AddHandler ParamCtl.StartEdit, AddressOf OnStartEdit
              AddHandler ParamCtl.ValueChanged, AddressOf OnValueChanged
              AddHandler ParamCtl.EndEdit, AddressOf OnEndEdit
              AddHandler ParamCtl.ElementClicked, AddressOf OnElementClick

              ' Handling of the context menu of a parameter control
              DirectCast(ParamCtl, Control).ContextMenu = New ContextMenu
              AddHandler DirectCast(ParamCtl, Control).ContextMenu.Popup, AddressOf OnContextMenuOpening

              Dim CR As New ControlRoot(ParamCtl, _GroupItems)
              _ParameterControls.Add(CR)
            End If
            ParamCtl = ParamCtl.NextConsumer
          Loop Until ParamCtl Is Nothing

        ElseIf TypeOf ChildCtl Is IParameterControlHost Then
          Dim ParamHost As IParameterControlHost = CType(ChildCtl, IParameterControlHost)
          ScanControl(ParamHost.Child)
        Else
          ScanControl(ChildCtl)
        End If
      Next
    End Sub

#End Region ' Internal handling of ParameterControls

#Region "Helper functions"

    ''' <summary>
    ''' Maps the binding's style to the control's display style. An executable Value parameter shows
    ''' as Execute, and styles not listed fall back to Display.
    ''' </summary>
    Private Shared Function GetParameterStyle(aParameter As IParameterBinding) As ParamStyle
      Select Case aParameter.Style
        Case ParameterStyle.Check : Return ParamStyle.Check
        Case ParameterStyle.IPAddress : Return ParamStyle.Execute
        Case ParameterStyle.List : Return ParamStyle.List
        Case ParameterStyle.Range : Return ParamStyle.Range
        Case ParameterStyle.Value
          If aParameter.IsExecute Then Return ParamStyle.Execute
          Return ParamStyle.Value
        Case Else
          Return ParamStyle.Display
      End Select
    End Function

    ''' <summary>
    ''' Builds a flag set. The base is Original, Modified or Corresponding depending on Source, and
    ''' each error condition ORs in its own flag. For example, a user-modified value that is out of
    ''' range gives Modified Or RangeViolated.
    ''' </summary>
    Private Shared Function GetCompositeParameterState(aParameter As IParameterBinding) As ParamState
      ' Composite of ParameterSource and ParameterState
      Dim Result As ParamState = ParamState.Original

      ' The value stored on the lowest level is obviously always original
      ' Values entered by the user will be shown as modified, 
      ' other sources indicate properly only as themself
      Select Case aParameter.Source
        Case ParameterSource.Modified : Result = ParamState.Modified
        Case ParameterSource.Consistency : Result = ParamState.Corresponding
      End Select

      If aParameter.IsCommandError Then Result = Result Or ParamState.CommandFailure
      If aParameter.IsCommunicationError Then Result = Result Or ParamState.PresetFailure
      If aParameter.IsDeviceError Then Result = Result Or ParamState.PostsetFailure
      If aParameter.IsOutOfRange Then Result = Result Or ParamState.RangeViolated
      If aParameter.IsInvalidModified Then Result = Result Or ParamState.Tampered
      Return Result
    End Function

    ''' <summary>
    ''' Used by event handlers; returns False when the control is not among the hooked ones.
    ''' </summary>
    Private Function UpdateControl(aCtl As IParameterControl, aUpdateAction As UpdateDataAction) As Boolean
      Dim CR As ControlRoot = FindControlRoot(aCtl)
      Return (Not CR Is Nothing) AndAlso UpdateControl(CR, aUpdateAction)
    End Function

    ''' <summary>
    ''' Updates the representation of a visible control
    ''' </summary>
    ''' <param name="aCR">The parameter control with its environment</param>
    ''' <param name="aUpdateAction">The type of update operation to be performed.</param>
    ''' <remarks></remarks>
    Private Function UpdateControl(aCR As ControlRoot, aUpdateAction As UpdateDataAction) As Boolean
      If aCR Is Nothing Then Throw New ArgumentNullException("aCR")

      Dim Ctl As IParameterControl = aCR.Ctl
      Dim GIB As IGroupItemBinding = aCR.NodeItem
      ' Returns False when the control's ParameterId has no group item or parameter; UpdateData
      ' collects these as failures.
      If GIB Is Nothing Then Return False

      Dim Parameter As IParameterBinding = GIB.GetParameter
      If Parameter Is Nothing Then Return False

      ' The action button is enabled only while communication is set and the item is executable.
      ' This is refreshed for every action, and UpdateCommunication stops right after it.
      Ctl.ActionEnabled = _CommunicationSet AndAlso GIB.IsExecutable

      If aUpdateAction = UpdateDataAction.UpdateCommunication Then
        Return True
      End If

      ' View elements without changing data
      Ctl.LabelText = _ParStateProvider.GetLabelText(Parameter)
      Ctl.UnitText = Parameter.Unit

      Dim strDescription As String = String.Empty
      Ctl.HelpText = _ParStateProvider.GetHelpText(Parameter, strDescription)
      Ctl.ValueToolTip = strDescription
      Ctl.ValueIconToolTip = strDescription

      ' Note: the default text of the action button is its expected name
      ' if no special label is defined.
      Ctl.ActionText = _ParStateProvider.GetActionText(Parameter)

      Ctl.ParameterStyle = GetParameterStyle(Parameter)

      ' Composite of ParameterSource and ParameterState
      Ctl.CurrentStatus = GetCompositeParameterState(Parameter)

      Ctl.ParameterIcon = _ParStateProvider.GetImageFromValueImageList(Parameter.IconIndex)

      ' Combo data
      Dim Items As List(Of String) = Parameter.ValueList
      ' An empty or missing list is passed to the control as Nothing, not as an empty array.
      If Items Is Nothing OrElse Items.Count = 0 Then
        Ctl.ValueList = Nothing
      Else
        Ctl.ValueList = Items.ToArray
      End If

      Ctl.ValueMaxLength = Parameter.TextLength

      ' The status and value are refreshed unless the control is in edit mode with a changed
      ' value, so an update arriving mid-edit does not overwrite pending input.
      If Not Ctl.IsInEditMode OrElse Not Ctl.ValueIsChanged Then
        ' Handle status display image
        Dim PS As ParameterState = Parameter.State
        Ctl.StatusIcon = _ParStateProvider.GetParameterStatusImage(Parameter, PS)
        Ctl.StatusIconToolTip = _ParStateProvider.GetParameterStatusToolTip(Parameter, PS)

        Dim strValue As String = Nothing
        If Ctl.RawValueNeeded Then
          strValue = Parameter.Value
        Else
          strValue = Parameter.Value
        End If

        ' Set new value, resets changed flag
        Ctl.Value = strValue
      End If

      ' Value icon
      Ctl.ValueIcon = _ParStateProvider.GetImageFromValueImageList(Parameter.ValueIconIndex)

      ' Handle some specific bits of the group item
      Ctl.ItemLocked = GIB.IsLocked
      Ctl.ItemVisible = GIB.IsVisible
      Return True
    End Function

    ''' <summary>
    ''' Shows an exclamation message through the originator; if showing it throws, the exception is
    ''' reported to the originator instead of being passed on.
    ''' </summary>
    Private Sub Message(aMessage As String, aMethod As System.Reflection.MethodBase)
      Try
        _Originator.Message(aMethod, aMessage, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, Nothing, Nothing)
      Catch exc As Exception
        _Originator.Exception(exc, System.Reflection.MethodBase.GetCurrentMethod)
      End Try
    End Sub

#End Region ' helper functions

#Region "Public methods for load and unload of parameters"

    ''' <summary>
    ''' Returns True once the originator accepted the value. A failure is logged through Exception,
    ''' shown to the user and returns False, though the event handlers ignore the result.
    ''' </summary>
    Private Function SetChangedParameterValue(aParameter As IParameterBinding, aValue As String) As Boolean
      Try
        ' Note: at this moment, it is not sure, if the modified value
        ' differes from the original value or not.
        ' So load value to localized property, the internal model will recognize
        ' an equal value without having any impact.
        _Originator.EditParameterValue(aParameter, aValue)
        Return True
      Catch exc As Exception
        Dim Method As System.Reflection.MethodBase
        Method = System.Reflection.MethodBase.GetCurrentMethod
        _Originator.Exception(exc, Method)
        Message(exc.Message, Method)
      End Try
      Return False
    End Function

    ''' <summary>
    ''' Previews the status of the value currently in the control before it is committed. The icon
    ''' and tooltip are replaced only when the provider reports a result.
    ''' </summary>
    Private Sub UpdateValueStatus(aCtl As IParameterControl, aParameter As IParameterBinding)
      Dim ValueImage As Image = Nothing
      Dim ToolTipText As String = Nothing
      If _ParStateProvider.EvaluateNewValueStatus(aCtl.Value, aParameter, ValueImage, ToolTipText) Then
        aCtl.StatusIcon = ValueImage
        aCtl.StatusIconToolTip = ToolTipText
      End If
    End Sub

    ''' <summary>
    ''' Adds or overwrites entries keyed by the parameter's Name. Items that are Nothing or not
    ''' parameters are skipped, and existing entries not in aGroupItems stay. When two items share a
    ''' Name, the later one wins.
    ''' </summary>
    Protected Sub UpdateGroupItems(aGroupItems As List(Of IGroupItemBinding))
      ' Reconstructing this list is a costy way to implement arbitrary relations.
      ' Otherwise every parameter control would require a unique fast access to its parameter.
      Dim GroupItem As IGroupItemBinding
      Dim Par As IParameterBinding
      Dim ParId As String
      For Each GroupItem In aGroupItems
        If Not GroupItem Is Nothing AndAlso GroupItem.IsParameter Then
          Par = GroupItem.GetParameter
          ParId = Par.Name
          _GroupItems(ParId) = GroupItem
        End If
      Next
    End Sub

    ''' <summary>
    ''' Clears the dictionary but keeps the same object, because every ControlRoot holds a reference
    ''' to it.
    ''' </summary>
    Protected Sub SetGroupItems(aGroupItems As List(Of IGroupItemBinding))
      _GroupItems.Clear()
      UpdateGroupItems(aGroupItems)
    End Sub

    ''' <summary>
    ''' Returns False when no control with a nonempty ParameterId was found, even if group items
    ''' were set.
    ''' </summary>
    Public Function Init(aGroupItems As List(Of IGroupItemBinding),
                         aContainer As Control) As Boolean
      ' Update and cache Dict-list of node items for parameter id
      SetGroupItems(aGroupItems)

      ' Scan control root and initialize parameter controls
      ScanContainer(aContainer)

      Return _ParameterControls.Count > 0
    End Function

    ''' <summary>
    ''' Can be called again to rescan: old hooks are removed while group items are kept, then each
    ''' newly found control gets a full update.
    ''' </summary>
    Public Sub ScanContainer(aContainer As Control)
      If aContainer Is Nothing Then Throw New ArgumentNullException("aContainer")
      Close(True)
      ScanControl(aContainer)
      UpdateData(UpdateDataAction.UpdateAll)
    End Sub

    ''' <summary>
    ''' Each control's edit is finished with cancel before its handlers are removed, its context
    ''' menu disposed and its root closed. Group items are cleared unless bPreserveGroupItems is
    ''' True, which ScanContainer passes.
    ''' </summary>
    Public Sub Close(Optional bPreserveGroupItems As Boolean = False)
      For Each CR As ControlRoot In _ParameterControls
        Dim Ctl As IParameterControl = CR.Ctl
        Ctl.FinishEditing(True)

        RemoveHandler Ctl.ElementClicked, AddressOf OnElementClick
        RemoveHandler Ctl.EndEdit, AddressOf OnEndEdit
        RemoveHandler Ctl.ValueChanged, AddressOf OnValueChanged
        RemoveHandler Ctl.StartEdit, AddressOf OnStartEdit

        Dim Menu As ContextMenu = DirectCast(Ctl, Control).ContextMenu
        If Not Menu Is Nothing Then
          RemoveHandler Menu.Popup, AddressOf OnContextMenuOpening
          Menu.Dispose()
        End If
        Ctl = Nothing
        CR.Close()
      Next
      _ParameterControls.Clear()
      If Not bPreserveGroupItems Then _GroupItems.Clear()
    End Sub

#End Region ' Public methods

#Region "Public methods for update of representation"

    ''' <summary>
    ''' Ends editing on every hooked control, cancelling or committing as abCancel says.
    ''' </summary>
    Public Sub FinishEditing(abCancel As Boolean)
      For Each CR As ControlRoot In _ParameterControls
        CR.Ctl.FinishEditing(abCancel)
      Next
    End Sub

    ''' <summary>
    ''' Reloads language texts from the originator, then refreshes all controls so labels and help
    ''' use the loaded texts.
    ''' </summary>
    Public Sub SetLanguage(astrLanguage As String)
      ' Load language specific string into the parameter base dictionary.
      _ParStateProvider.LoadLanguageTexts(_Originator)

      ' Set new labels and unit
      UpdateData(UpdateDataAction.UpdateAll)
    End Sub

    ''' <summary>
    ''' Updates every control and reports those whose ParameterId had no group item or parameter in
    ''' one warning trace. For ids A and B, the message is the header line followed by "A,B".
    ''' </summary>
    Public Sub UpdateData(aUpdateAction As UpdateDataAction)
      ' Handle all parameter controls and update them properly.
      Dim Failures As New Specialized.StringCollection
      For Each CR As ControlRoot In _ParameterControls
        If Not UpdateControl(CR, aUpdateAction) Then
          Failures.Add(CR.Ctl.ParameterId)
        End If
      Next

      If Failures.Count > 0 Then
        Dim aryFailures(Failures.Count - 1) As String
        Failures.CopyTo(aryFailures, 0)
        Dim strMessage As String = String.Format("Following parameter IDs couldn't be updated:{0}{1}", _
                                                 Environment.NewLine, _
                                                 String.Join(",", aryFailures))
        _Originator.Trace(strMessage, System.Reflection.MethodBase.GetCurrentMethod, TSeverity.Warning)
      End If
    End Sub

    ''' <summary>
    ''' Merges the given items into the existing dictionary, without clearing it, before updating.
    ''' </summary>
    Public Sub UpdateData(aUpdateAction As UpdateDataAction, aGroupItems As List(Of IGroupItemBinding))
      ' Cache Dict-list of node items for parameter id
      UpdateGroupItems(aGroupItems)
      UpdateData(aUpdateAction)
    End Sub

    ''' <summary>
    ''' Lists the ParameterIds of hooked controls that currently have a group item; an id shared by
    ''' several controls appears once for each control.
    ''' </summary>
    Public Function GetBoundParameterControlIds() As ArrayList
      Dim Result As New ArrayList
      For Each CR As ControlRoot In _ParameterControls
        If _GroupItems.ContainsKey(CR.Ctl.ParameterId) Then Result.Add(CR.Ctl.ParameterId)
      Next
      Return Result
    End Function

    ''' <summary>
    ''' The subset of bound ids whose controls ask to be hidden in the parameter grid.
    ''' </summary>
    Public Function GetHiddenParameterControlIds() As ArrayList
      Dim Result As New ArrayList
      For Each CR As ControlRoot In _ParameterControls
        If _GroupItems.ContainsKey(CR.Ctl.ParameterId) AndAlso CR.Ctl.HideInParameterGrid Then Result.Add(CR.Ctl.ParameterId)
      Next
      Return Result
    End Function

    ''' <summary>
    ''' A new value refreshes only the action button state of all controls; setting the current
    ''' value again does nothing.
    ''' </summary>
    Public Property CommunicationSet As Boolean
      Set(value As Boolean)
        If value <> _CommunicationSet Then
          _CommunicationSet = value
          UpdateData(UpdateDataAction.UpdateCommunication)
        End If
      End Set
      Get
        Return _CommunicationSet
      End Get
    End Property

#End Region ' Public methods

  End Class ' CParameterControlHost

End Namespace

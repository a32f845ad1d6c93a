Imports System.Reflection

''' <summary>
''' Each test gets a new instance, and so a new form, new controls and a new host bound through
''' Init. Dispose closes the form afterwards.
''' </summary>
Public Class ParameterControlHostTests
    Implements IDisposable

    ''' <summary>
    ''' A wrapper that hands its inner container to the host through Child.
    ''' </summary>
    Private Class CWrapper
        Inherits Panel
        Implements IParameterControlHost
        ''' <summary>
        ''' The Mode control sits inside this inner panel. The wrapper itself is the form's child,
        ''' so Mode can be bound only if the host looks through Child.
        ''' </summary>
        Private m_Child As New Panel
        Public Sub New(ByVal aControl As Control)
            m_Child.Controls.Add(aControl)
            Me.Controls.Add(m_Child)
        End Sub
        Public ReadOnly Property Child() As Control Implements IParameterControlHost.Child
            Get
                Return m_Child
            End Get
        End Property
    End Class

    Private m_Form As New Form With {.ShowInTaskbar = False, .ClientSize = New Size(400, 300)}
    Private m_Originator As New CExampleOriginator
    Private m_Parameters As List(Of IGroupItemBinding) = Program.CreateParameters()
    Private m_Host As CParameterControlHost
    ''' <summary>
    ''' Controls are keyed by id, except "Chained", whose id is Temperature. The key "" holds a
    ''' control whose id is empty.
    ''' </summary>
    Private m_Controls As New Dictionary(Of String, ParameterEditControl)

    Public Sub New()
        Dim lLimit As New CExampleParameter("Limit", "5") With {.Style = ParameterStyle.ReadOnly, .IsNumeric = True}
        lLimit.RangeMinValues.Add("0")
        lLimit.RangeMaxValues.Add("10")
        m_Parameters.Add(lLimit)
        Dim lTop As Integer = 0
        ' "Ghost" has no parameter and ends up in the trace warning. Neither it nor the empty id
        ' ends up among the bound ids.
        For Each lId As String In New String() {"Temperature", "Mode", "Reset", "Limit", "Ghost", ""}
            m_Controls(lId) = New ParameterEditControl(lId) With {.Top = lTop}
            lTop += 30
        Next
        ' The chained control is reached through NextConsumer only, the Mode control through a wrapper's Child.
        m_Controls("Chained") = New ParameterEditControl("Temperature") With {.HideInParameterGrid = True}
        m_Controls("Temperature").NextConsumer = m_Controls("Chained")
        ' Mode is left out here and added only through the wrapper below.
        For Each lId As String In New String() {"Temperature", "Reset", "Limit", "Ghost", ""}
            m_Form.Controls.Add(m_Controls(lId))
        Next
        m_Form.Controls.Add(New CWrapper(m_Controls("Mode")) With {.Top = 30, .Size = New Size(390, 30)})
        m_Form.Show()
        m_Host = New CParameterControlHost(m_Originator, New CComponents().GetStatusImageList(), New Dictionary(Of ParameterSource, Image), Nothing)
        m_Originator.Host = m_Host
        ' Init reports True even though Ghost could not be bound; that failure only goes to the
        ' trace.
        Assert.True(m_Host.Init(m_Parameters, m_Form))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Form.Dispose()
    End Sub

    Private Function Parameter(ByVal aName As String) As CExampleParameter
        Return DirectCast(m_Parameters.Find(Function(aItem) aItem.GetParameter.Name = aName), CExampleParameter)
    End Function

    ''' <summary>
    ''' Opens the control's context menu as ContextMenu.Show does (source control, then Popup) and
    ''' clicks the item whose text starts with aText.
    ''' </summary>
    Private Sub ClickMenu(ByVal aControl As Control, ByVal aText As String)
        ' ClickMenu sets the private src_control field so that SourceControl points at the
        ' control. It then runs OnPopup, so Popup handlers fill the menu as in a real Show, and
        ' finally clicks the first item whose text starts with aText.
        Dim lMenu As ContextMenu = aControl.ContextMenu
        GetType(ContextMenu).GetField("src_control", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(lMenu, aControl)
        GetType(ContextMenu).GetMethod("OnPopup", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lMenu, New Object() {EventArgs.Empty})
        lMenu.MenuItems.Cast(Of MenuItem).First(Function(aItem) aItem.Text.StartsWith(aText)).PerformClick()
    End Sub

    <Fact>
    Public Sub Init_BindsControlsAndUpdateDataFillsThem()
        ' The bound order is the direct controls first, Temperature twice (itself and its chained
        ' control), and then Mode from the wrapper. The hidden list holds only the chained
        ' Temperature, which has HideInParameterGrid set.
        Assert.Equal(New Object() {"Temperature", "Temperature", "Reset", "Limit", "Mode"}, m_Host.GetBoundParameterControlIds().ToArray())
        Assert.Equal(New Object() {"Temperature"}, m_Host.GetHiddenParameterControlIds().ToArray())
        Assert.Contains(m_Originator.Log, Function(aLine) aLine.StartsWith("Trace Warning: Following parameter IDs couldn't be updated:") AndAlso aLine.EndsWith("Ghost"))

        Dim lTemperature As ParameterEditControl = m_Controls("Temperature")
        Assert.Equal("Temperature", lTemperature.LabelText)
        Assert.Equal("°C", lTemperature.UnitText)
        Assert.Equal("25", lTemperature.Value)
        Assert.Equal("Set point of the heater", lTemperature.HelpText)
        Assert.Equal(ParamStyle.Value, lTemperature.ParameterStyle)
        ' The chained control gets the same value as the control it hangs from.
        Assert.Equal("25", m_Controls("Chained").Value)
        Assert.Equal(New String() {"Auto", "Manual", "Off"}, m_Controls("Mode").ValueList)
        Assert.Equal("Auto", m_Controls("Mode").Value)
        Assert.Equal("Run", m_Controls("Reset").ActionText)
        Assert.Equal(ParamStyle.Display, m_Controls("Reset").ParameterStyle)
        Assert.Equal("", m_Controls("Ghost").LabelText)

        ' ActionEnabled follows CommunicationSet both ways.
        Assert.False(m_Controls("Reset").ActionEnabled)
        m_Host.CommunicationSet = True
        Assert.True(m_Controls("Reset").ActionEnabled)
        m_Host.CommunicationSet = False
        Assert.False(m_Controls("Reset").ActionEnabled)

        Parameter("Temperature").UiLabel = "Heater"
        ' UpdateCommunication leaves the label alone; only SetLanguage reads the new UiLabel. The
        ' log shows two dictionary reads in all.
        m_Host.UpdateData(UpdateDataAction.UpdateCommunication)
        Assert.Equal("Temperature", lTemperature.LabelText)
        m_Host.SetLanguage("en")
        Assert.Equal("Heater", lTemperature.LabelText)
        Assert.Equal(2, m_Originator.Log.FindAll(Function(aLine) aLine.StartsWith("GetDictionaryTexts")).Count)
    End Sub

    <Fact>
    Public Sub Edits_CommitListsAtOnceAndValuesWhenTheEditEnds()
        ' A list edit commits as soon as it is set: the pre-edit runs, then EditParameterValue
        ' with state Modified.
        m_Controls("Mode").SetEditValue("Manual")
        Assert.Contains("DoPreEdit Mode: True", m_Originator.Log)
        Assert.Contains("EditParameterValue Mode=Manual Modified", m_Originator.Log)
        ' The commit's refresh keeps the selection, so ending the edit commits no empty value.
        Assert.Equal("Manual", m_Controls("Mode").Value)
        m_Controls("Mode").FinishEditing(False)
        Assert.DoesNotContain(m_Originator.Log, Function(aLine) aLine.StartsWith("EditParameterValue Mode= "))

        Dim lTemperature As ParameterEditControl = m_Controls("Temperature")
        ' A value edit commits nothing until FinishEditing. 150 lies outside 0..100, so the stored
        ' state is InvalidValue and the status is Modified Or RangeViolated, which is 1 Or 32, or
        ' 33.
        lTemperature.SetEditValue("150")
        Assert.DoesNotContain(m_Originator.Log, Function(aLine) aLine.StartsWith("EditParameterValue Temperature"))
        lTemperature.FinishEditing(False)
        Assert.Contains("EditParameterValue Temperature=150 InvalidValue", m_Originator.Log)
        Assert.Equal("150", lTemperature.Value)
        Assert.Equal(ParamState.Modified Or ParamState.RangeViolated, lTemperature.CurrentStatus)
        Assert.Equal("Invalid value" & Environment.NewLine & "Allowed: 0..100", lTemperature.StatusIconToolTip)

        ' An edit that ends unchanged rewrites the control from the parameter.
        lTemperature.LabelText = "typed over"
        ' During the edit the parameter holds a PreEditHandler whose lock shows on the control,
        ' and the handler is cleared when the edit ends. The count of 1 shows that the unchanged
        ' 150 was not committed again.
        lTemperature.SetEditValue("150")
        Assert.NotNull(Parameter("Temperature").PreEditHandler)
        Parameter("Temperature").PreEditHandler.PreEditLock = PreEditState.Locked
        Assert.Equal(PreEditState.Locked, lTemperature.PreEditLock)
        lTemperature.FinishEditing(False)
        Assert.Null(Parameter("Temperature").PreEditHandler)
        Assert.Equal("Temperature", lTemperature.LabelText)
        Assert.Equal(1, m_Originator.Log.FindAll(Function(aLine) aLine.StartsWith("EditParameterValue Temperature")).Count)

        ' A refused edit does not start.
        m_Originator.AllowEdit = False
        ' With AllowEdit False the StartEdit is cancelled, so no edit mode is entered and the
        ' value stays 150.
        lTemperature.SetEditValue("20")
        Assert.False(lTemperature.IsInEditMode)
        Assert.Equal("150", lTemperature.Value)
    End Sub

    <Fact>
    Public Sub ValueChanged_OnReadOnlyParameterSetsTheStatusOfTheTypedValue()
        Dim lLimit As ParameterEditControl = m_Controls("Limit")
        ' On a ReadOnly parameter each typed value sets the status tooltip at once, with no
        ' FinishEditing: 50 breaks 0..10, while 7 is "Changed".
        lLimit.SetEditValue("50")
        Assert.Equal("Invalid value" & Environment.NewLine & "Allowed: 0..10", lLimit.StatusIconToolTip)
        lLimit.SetEditValue("7")
        Assert.Equal("Changed", lLimit.StatusIconToolTip)
    End Sub

    <Fact>
    Public Sub ActionButton_RunsThePrivateFunctionThroughTheOriginator()
        ' The action button runs only once communication is set.
        m_Host.CommunicationSet = True
        m_Controls("Reset").Controls.OfType(Of Button)().First().PerformClick()
        Assert.Contains(m_Originator.Log, Function(aLine) aLine.StartsWith("DoParameterAction Reset: ran with 0 arguments"))
    End Sub

    <Fact>
    Public Sub ContextMenu_SetsDefaultStoredMinAndMax()
        Dim lTemperature As ParameterEditControl = m_Controls("Temperature")
        ' The combo box inside the control carries the same menu, so the Default item works from
        ' there too.
        Dim lBox As Control = lTemperature.Controls.OfType(Of ComboBox)().First()
        ' The menu sets the value in turn to the default 20, the max 100, the min 0 and the stored
        ' 25.
        ClickMenu(lBox, "Default")
        Assert.Equal("20", lTemperature.Value)
        ClickMenu(lTemperature, "Max")
        Assert.Equal("100", lTemperature.Value)
        ClickMenu(lTemperature, "Min")
        Assert.Equal("0", lTemperature.Value)
        ClickMenu(lTemperature, "Stored")
        Assert.Equal("25", lTemperature.Value)
        ClickMenu(lTemperature, "Help")
        ' A control reached through NextConsumer has a menu of its own.
        ClickMenu(m_Controls("Chained"), "Max")
        Assert.Equal("100", m_Controls("Chained").Value)
        Assert.Equal("Help|Default: 20|Stored: 25|Min: 0|Max: 100", _
                     String.Join("|", lTemperature.ContextMenu.MenuItems.Cast(Of MenuItem).Select(Function(aItem) aItem.Text)))
    End Sub

    <Fact>
    Public Sub CloseAndFinishEditing_EndEditsAndUnwireTheControls()
        Dim lTemperature As ParameterEditControl = m_Controls("Temperature")
        lTemperature.SetEditValue("30")
        ' FinishEditing(True) cancels the edit, ends edit mode and puts back the stored 25.
        m_Host.FinishEditing(True)
        Assert.False(lTemperature.IsInEditMode)
        Assert.Equal("25", lTemperature.Value)

        lTemperature.SetEditValue("40")
        ' Close ends the edit and clears the bound ids. An unchanged log count shows that later
        ' edits reach neither the host nor the originator.
        m_Host.Close()
        Assert.False(lTemperature.IsInEditMode)
        Assert.Empty(m_Host.GetBoundParameterControlIds())
        Dim lLogCount As Integer = m_Originator.Log.Count
        m_Controls("Mode").SetEditValue("Off")
        lTemperature.SetEditValue("50")
        lTemperature.FinishEditing(False)
        Assert.Equal(lLogCount, m_Originator.Log.Count)
    End Sub

End Class

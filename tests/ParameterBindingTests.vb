Imports System.Reflection

''' <summary>
''' Checks how ParameterStateProvider turns a parameter's flags, style, range and value list into
''' texts, images, tooltips and context menus. CExampleOriginator supplies the language texts.
''' </summary>
Public Class ParameterBindingTests

    ''' <summary>
    ''' m_Sources is read once for each test instance, so Assert.Same can compare the provider's
    ''' source images with these same objects.
    ''' </summary>
    Private Shared m_Components As New CComponents
    Private m_Originator As New CExampleOriginator
    Private m_Sources As Dictionary(Of ParameterSource, Image) = m_Components.GetSourceImageList()

    ''' <summary>
    ''' The value image list holds only the key "3", so index 3 finds an image while 4 and -1 give
    ''' Nothing.
    ''' </summary>
    Private Function NewProvider() As ParameterStateProvider
        Return New ParameterStateProvider(m_Originator, m_Components.GetStatusImageList(), m_Sources, _
                                          New Dictionary(Of String, Icon) From {{"3", CGUIHelpers.ConvertToIcon(New Bitmap(16, 16))}})
    End Function

    ''' <summary>
    ''' The stored value is "5" with one range of 0..10. That makes "20" out of range, "7" a change
    ''' and "5" a return to the stored value.
    ''' </summary>
    Private Shared Function Numeric(ByVal aStyle As ParameterStyle) As CExampleParameter
        Dim lParameter As New CExampleParameter("P", "5") With {.Style = aStyle, .IsNumeric = True}
        lParameter.RangeMinValues.Add("0")
        lParameter.RangeMaxValues.Add("10")
        Return lParameter
    End Function

#Region "ParameterStateProvider"
    <Fact>
    Public Sub Provider_GivesTextsAndImages()
        Dim lProvider As ParameterStateProvider = NewProvider()
        ' A parameter that is both action and execute gives "Run", execute alone gives "Execute",
        ' and neither gives an empty text.
        Assert.Equal("Run", lProvider.GetActionText(New CExampleParameter("A", "") With {.IsAction = True, .IsExecute = True}))
        Assert.Equal("Execute", lProvider.GetActionText(New CExampleParameter("E", "") With {.IsExecute = True}))
        Assert.Equal("", lProvider.GetActionText(New CExampleParameter("V", "")))
        Assert.Equal("Open", lProvider.GetButtonExternControlText(ParameterStateProvider.ButtonExternalControl.Open))
        Assert.Equal("Unit", lProvider.GetGridHeaderText(ParameterStateProvider.GridColumn.Unit))
        Assert.Equal("Max: ", lProvider.GetMenuText(ParameterStateProvider.MenuEntry.MnMax))
        Assert.Equal("Temp", lProvider.GetLabelText(New CExampleParameter("T", "") With {.UiLabel = "Temp"}))
        Assert.Equal(New Size(16, 16), lProvider.GetImageFromValueImageList(3).Size)
        Assert.Null(lProvider.GetImageFromValueImageList(4))
        Assert.Null(lProvider.GetImageFromValueImageList(-1))

        Dim lParameter As New CExampleParameter("P", "1") With {.Source = ParameterSource.User}
        ' In the Ok state the status image is the very source image of the parameter's Source.
        Assert.Same(m_Sources(ParameterSource.User), lProvider.GetParameterStatusImage(lParameter, ParameterState.Ok))
        Assert.NotNull(lProvider.GetParameterStatusImage(lParameter, ParameterState.InvalidValue))
    End Sub

    <Fact>
    Public Sub Provider_LoadsLanguageTextsOrTracesTheirLack()
        ' Its dictionary read gives Nothing, so the constructor writes a warning to the
        ' originator's log and the menu texts stay Nothing until LoadLanguageTexts is called with
        ' a working originator.
        Dim lOriginator As New CFailingTexts
        Dim lProvider As New ParameterStateProvider(lOriginator, New Dictionary(Of ParameterState, Image), New Dictionary(Of ParameterSource, Image), Nothing)
        Assert.Contains("Trace Warning: Could not read language dependent texts", lOriginator.Log)
        Assert.Null(lProvider.GetMenuText(ParameterStateProvider.MenuEntry.MnHelp))
        lProvider.LoadLanguageTexts(m_Originator)
        Assert.Equal("Help", lProvider.GetMenuText(ParameterStateProvider.MenuEntry.MnHelp))
    End Sub

    Private Class CFailingTexts
        Inherits CExampleOriginator
        Implements INotificationBinding
        ''' <summary>
        ''' Shadows together with Implements sends calls made through INotificationBinding to this
        ''' method instead of the base one.
        ''' </summary>
        Public Shadows Function GetDictionaryTexts(ByVal aDictionary As String, ByVal aKeys() As String) As String() Implements INotificationBinding.GetDictionaryTexts
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub Provider_EvaluatesTypedValues()
        Dim lProvider As ParameterStateProvider = NewProvider()
        Dim lImage As Image = Nothing
        Dim lToolTip As String = Nothing
        Dim lNumeric As CExampleParameter = Numeric(ParameterStyle.ReadOnly)

        ' A ReadOnly-style parameter gives True. "abc" is not numeric, so the tooltip says only
        ' "Invalid value", with no range part.
        Assert.True(lProvider.EvaluateNewValueStatus("abc", lNumeric, lImage, lToolTip))
        Assert.Equal("Invalid value", lToolTip)
        Assert.Same(lProvider.GetParameterStatusImage(lNumeric, ParameterState.InvalidValue), lImage)
        ' 20 lies outside 0..10, so the allowed range is added on a second line.
        lProvider.EvaluateNewValueStatus("20", lNumeric, lImage, lToolTip)
        Assert.Equal("Invalid value" & Environment.NewLine & "Allowed: 0..10", lToolTip)
        ' 7 is valid but differs from the stored 5, so the tooltip is "Changed".
        lProvider.EvaluateNewValueStatus("7", lNumeric, lImage, lToolTip)
        Assert.Equal("Changed", lToolTip)
        ' The stored value itself gives an empty tooltip and the Ok image.
        lProvider.EvaluateNewValueStatus("5", lNumeric, lImage, lToolTip)
        Assert.Equal("", lToolTip)
        Assert.Same(lProvider.GetParameterStatusImage(lNumeric, ParameterState.Ok), lImage)
        ' Back at a stored value that is already invalid, the parameter's own tooltip stays.
        lNumeric.State = ParameterState.InvalidValue
        lNumeric.IsOutOfRange = True
        ' The range line here comes from IsOutOfRange on the parameter, not from the typed 5,
        ' which is inside 0..10.
        lProvider.EvaluateNewValueStatus("5", lNumeric, lImage, lToolTip)
        Assert.Equal("Invalid value" & Environment.NewLine & "Allowed: 0..10", lToolTip)

        ' TextLength 3 caps the length: "abcd" has 4 characters and is invalid, while "abc" is
        ' accepted.
        Dim lText As New CExampleParameter("T", "ab") With {.Style = ParameterStyle.ReadOnly, .TextLength = 3}
        lProvider.EvaluateNewValueStatus("abcd", lText, lImage, lToolTip)
        Assert.Equal("Invalid value", lToolTip)
        lProvider.EvaluateNewValueStatus("abc", lText, lImage, lToolTip)
        Assert.Equal("Changed", lToolTip)

        ' For a Selection, a value missing from ValueList reports "Not in the list" instead of a
        ' range.
        Dim lSelection As New CExampleParameter("S", "a") With {.Style = ParameterStyle.Selection, .ValueList = New List(Of String) From {"a", "b"}}
        lProvider.EvaluateNewValueStatus("c", lSelection, lImage, lToolTip)
        Assert.Equal("Invalid value" & Environment.NewLine & "Not in the list", lToolTip)
        lProvider.EvaluateNewValueStatus("b", lSelection, lImage, lToolTip)
        Assert.Equal("Changed", lToolTip)

        lToolTip = "untouched"
        ' A Value-style parameter gives False and leaves the ByRef tooltip as it was.
        Assert.False(lProvider.EvaluateNewValueStatus("1", Numeric(ParameterStyle.Value), lImage, lToolTip))
        Assert.Equal("untouched", lToolTip)
    End Sub

    <Fact>
    Public Sub Provider_ReportsTheFirstErrorCause()
        Dim lProvider As ParameterStateProvider = NewProvider()
        ' Every error flag is set, and the loop clears one flag per step to show which cause wins.
        Dim lParameter As CExampleParameter = Numeric(ParameterStyle.Value)
        lParameter.StateErrorText = "detail"
        lParameter.IsCommandError = True
        lParameter.IsCommunicationError = True
        lParameter.IsDeviceError = True
        lParameter.IsOutOfRange = True
        Dim lToolTips As New List(Of String)
        ' Traced step by step: command error first, then communication error, then device error
        ' with the detail text. With the detail cleared the text becomes "Unknown device error",
        ' and once the device flag is cleared the range text shows. The detail is added only to
        ' the first three causes.
        For lStep As Integer = 0 To 4
            lToolTips.Add(lProvider.GetParameterStatusToolTip(lParameter, ParameterState.InvalidValue))
            Select Case lStep
                Case 0 : lParameter.IsCommandError = False
                Case 1 : lParameter.IsCommunicationError = False
                Case 2 : lParameter.StateErrorText = ""
                Case 3 : lParameter.IsDeviceError = False
            End Select
        Next
        Dim NL As String = Environment.NewLine
        Assert.Equal(New String() {"Command error" & NL & "detail", "Communication error" & NL & "detail", "Device error" & NL & "detail", _
                                   "Device error" & NL & "Unknown device error", "Invalid value" & NL & "Allowed: 0..10"}, lToolTips.ToArray())
        ' With no range fault and no detail the tooltip is plain "Invalid value". A detail text is
        ' added on a second line.
        lParameter.IsOutOfRange = False
        Assert.Equal("Invalid value", lProvider.GetParameterStatusToolTip(lParameter, ParameterState.InvalidValue))
        lParameter.StateErrorText = "other"
        Assert.Equal("Invalid value" & NL & "other", lProvider.GetParameterStatusToolTip(lParameter, ParameterState.InvalidValue))
        lParameter.Style = ParameterStyle.Selection
        lParameter.IsOutOfRange = True
        Assert.Equal("Invalid value" & NL & "Not in the list", lProvider.GetParameterStatusToolTip(lParameter, ParameterState.InvalidValue))
        ' Modified gives "Changed", InsecureValue gives its own text, and Cleared gives an empty
        ' string.
        Assert.Equal("Changed", lProvider.GetParameterStatusToolTip(lParameter, ParameterState.Modified))
        Assert.Equal("Insecure value", lProvider.GetParameterStatusToolTip(lParameter, ParameterState.InsecureValue))
        Assert.Equal("", lProvider.GetParameterStatusToolTip(lParameter, ParameterState.Cleared))
    End Sub

    <Fact>
    Public Sub Provider_JoinsHelpAndTimeStamp()
        Dim lProvider As ParameterStateProvider = NewProvider()
        Dim lParameter As New CExampleParameter("P", "1") With {.Help = "Help", .ToolTipText = "Tip"}
        Dim lValueToolTip As String = Nothing
        ' Help and ToolTipText are joined with a newline. With no time stamp the value tooltip is
        ' empty.
        Assert.Equal("Help" & Environment.NewLine & "Tip", lProvider.GetHelpText(lParameter, lValueToolTip))
        Assert.Equal("", lValueToolTip)
        ' A fixed local time is used. Once TimeStamp is set, the value tooltip adds "Set at" with
        ' the culture's long time format, and the empty Help is left out of the help text.
        Dim lTime As New Date(2026, 1, 2, 3, 4, 5, DateTimeKind.Local)
        lParameter.TimeStamp = lTime
        lParameter.Help = ""
        Assert.Equal("Tip", lProvider.GetHelpText(lParameter, lValueToolTip))
        Assert.Equal("Tip" & Environment.NewLine & String.Format("Set at {0:T}", lTime), lValueToolTip)
    End Sub

    <Fact>
    Public Sub Provider_BuildsTheContextMenu()
        Dim lProvider As ParameterStateProvider = NewProvider()
        ' One ContextMenu is reused. The later builds show five items, not ten, so each build
        ' replaces the items instead of adding to them.
        Dim lMenu As New ContextMenu
        Dim lClicks As New List(Of String)
        ' Each handler records its own name, so the order of clicks can be checked.
        Dim lHandler As Func(Of String, EventHandler) = Function(aName) Sub(s, e) lClicks.Add(aName)
        Dim lBuild As Action(Of CExampleParameter) = _
            Sub(aParameter) lProvider.BuildContextMenu(lMenu, aParameter, lHandler("help"), lHandler("def"), lHandler("pers"), lHandler("min"), lHandler("max"))
        Dim lTexts As Func(Of Menu, String) = Function(aMenu) String.Join("|", aMenu.MenuItems.Cast(Of MenuItem).Select(Function(aItem) aItem.Text))

        Dim lParameter As CExampleParameter = Numeric(ParameterStyle.Value)
        lParameter.DefaultValue = "3"
        ' With a single range, Min and Max appear as flat items.
        lBuild(lParameter)
        Assert.Equal("Help|Default: 3|Stored: 5|Min: 0|Max: 10", lTexts(lMenu))
        ' Index 4 is Max and index 0 is Help; each click reaches its own handler.
        lMenu.MenuItems(4).PerformClick()
        lMenu.MenuItems(0).PerformClick()
        Assert.Equal(New String() {"max", "help"}, lClicks.ToArray())

        ' A second range of 20..20 turns the ranges into submenus "Range 0" and "Range 1". The
        ' submenu's first item is hidden, and a range whose min equals its max shows one value
        ' with no Min or Max.
        lParameter.RangeMinValues.Add("20")
        lParameter.RangeMaxValues.Add("20")
        ' IsEditable False disables the Default item while Help stays enabled.
        lParameter.IsEditable = False
        lBuild(lParameter)
        Assert.Equal("Help|Default: 3|Stored: 5|Range 0|Range 1", lTexts(lMenu))
        Assert.Equal("0|Min: 0|Max: 10", lTexts(lMenu.MenuItems(3)))
        Assert.False(lMenu.MenuItems(3).MenuItems(0).Visible)
        Assert.Equal("1|20", lTexts(lMenu.MenuItems(4)))
        Assert.False(lMenu.MenuItems(1).Enabled)
        Assert.True(lMenu.MenuItems(0).Enabled)

        ' A ReadOnly, non-numeric parameter folds all ranges into one disabled "Range 0..10, 20"
        ' entry.
        lParameter.Style = ParameterStyle.ReadOnly
        lParameter.IsNumeric = False
        lBuild(lParameter)
        Assert.Equal("Help|Default: 3|Stored: 5|Range 0..10, 20", lTexts(lMenu))
        Assert.False(lMenu.MenuItems(3).Enabled)
        ' A Selection parameter gets no range entries at all.
        lParameter.Style = ParameterStyle.Selection
        lBuild(lParameter)
        Assert.Equal("Help|Default: 3|Stored: 5", lTexts(lMenu))
    End Sub
#End Region

End Class

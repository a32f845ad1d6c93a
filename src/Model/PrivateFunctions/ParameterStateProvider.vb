' Produces the localized texts, status images and tooltips that a parameter data viewer shows for
' parameter bindings. The constructor stores the image maps and loads all language texts once from
' the originator into private fields; the Get methods then map enum values or parameter states to
' those fields or images. EvaluateNewValueStatus judges a value typed by the user against the
' parameter's style, numeric flag, text length, validation and persistent value, and returns the
' resulting status icon and tooltip without changing the parameter. BuildContextMenu fills a
' WinForms context menu with help, default, persistent and range entries wired to handlers the
' caller supplies.
Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.Reflection
Imports System.Xml
Imports MIDETRA.DTM.Model.DataBinding
Imports MIDETRA.DTM.PrivateFunctions

Namespace Model.PrivateFunctions

    ''' <summary>
    ''' This class is central for generating all strings and icon/image textes for DtmModel.DataBinding.<p/>
    ''' Therefore different maps have to be passed to the constructor method of the class:<br/>
    ''' <list type="bullet">
    ''' <item>State map - maps ParameterStates to their icon/image</item>
    ''' <item>Source map - maps ParameterSources to their icon/images</item>
    ''' <item>Value map - maps string keys to icons, which should be shown to the user</item>
    ''' </list>
    ''' </summary>
    ''' <remarks>
    ''' Don't use event log any more. Otherwise it will crash, when fast changes of values occur.
    ''' </remarks>
    Public Class ParameterStateProvider

#Region "State"
        ''' <summary>
        ''' Used for every state except Ok; a state with no entry gets no image.
        ''' </summary>
        Private _StatusImageList As Dictionary(Of ParameterState, Drawing.Image)
        ''' <summary>
        ''' Used only when the state is Ok, so an Ok parameter shows an image for its value source
        ''' instead of its state.
        ''' </summary>
        Private _SourceImageList As Dictionary(Of ParameterSource, Drawing.Image)
        ''' <summary>
        ''' Keys are integer indices written in invariant culture, e.g. index 3 is looked up as "3".
        ''' May be Nothing, which the constructor allows.
        ''' </summary>
        Private _ValueImageList As Dictionary(Of String, Drawing.Icon)
#End Region ' State

#Region "Private texts"
        ''' <summary>
        ''' All text fields below are filled by LoadLanguageTexts and keep their previous value,
        ''' Nothing on first load, when the dictionary returns no texts.
        ''' </summary>
        Private ParCntMnHelp As String
        Private ParCntMnDefault As String
        Private ParCntMnPersistent As String
        Private ParCntMnRange As String
        Private ParCntMnMin As String
        Private ParCntMnMax As String

        Private ParStateChanged As String
        Private ParStateInsecure As String
        Private ParStateInvalidErr As String
        Private ParStateRangeErr As String
        Private ParStateComErr As String
        Private ParStateDeviceErr As String
        Private ParStateConfValidationErr As String
        Private ParStateDevAnyErr As String
        Private ParStateInvSelectErr As String

        Private ParBtnOpen As String
        Private ParBtnClose As String
        Private ParBtnAction As String
        Private ParBtnExecute As String
        Private ParTimeStampToolTip As String

        Private ParGrdHdrLabel As String
        Private ParGrdHdrStatusIcon As String
        Private ParGrdHdrSourceIcon As String
        Private ParGrdHdrValueIcon As String
        Private ParGrdHdrParameterIcon As String
        Private ParGrdHdrValue As String
        Private ParGrdHdrUnit As String
#End Region ' Private texts

#Region "Life time management"
        ''' <summary>
        ''' Creates a new instance of the class. All maps are passed to the constructor.
        ''' </summary>
        ''' <param name="aOriginator">The (Dtm)Model instance, which will trace and provides .lng properties.</param>
        ''' <param name="aStatusImageList">Maps ParameterState values to images for the status icon.</param>
        ''' <param name="aSourceImageList">Maps ParameterSource values to images for the source icon.</param>
        ''' <param name="aValueImageList">Maps indices to icons to show to the user.</param>
        ''' <exception cref="System.ArgumentNullException">If the status map, the source map or aOriginator is null.</exception>
        Public Sub New(ByVal aOriginator As INotificationBinding, _
                       ByVal aStatusImageList As Dictionary(Of ParameterState, Drawing.Image), _
                       ByVal aSourceImageList As Dictionary(Of ParameterSource, Drawing.Image), _
                       ByVal aValueImageList As Dictionary(Of String, Drawing.Icon))
            If aOriginator Is Nothing Then Throw New ArgumentNullException("aOriginator")
            If aStatusImageList Is Nothing Then Throw New ArgumentNullException("aStatusImageList")
            ' The value image map is not checked; Nothing is accepted and handled in
            ' GetImageFromValueImageList.
            If aSourceImageList Is Nothing Then Throw New ArgumentNullException("aSourceImageList")

            Me._StatusImageList = aStatusImageList
            Me._SourceImageList = aSourceImageList
            Me._ValueImageList = aValueImageList

            ' Texts are loaded here so that every getter has text as soon as the instance exists;
            ' LoadLanguageTexts can be called again to reload them.
            Me.LoadLanguageTexts(aOriginator)
        End Sub
#End Region ' Life time management

#Region "Private methods"
        ''' <summary>
        ''' Checks if a string contains a numeric value
        ''' </summary>
        ''' <param name="aValue">Value to check</param>
        ''' <returns>Boolean flag indicating is numeric</returns>
        Private Shared Function IsNumeric(ByVal aValue As String) As Boolean
            ' The XmlConvert spellings of Single NaN and both infinities count as numeric in
            ' addition to what Information.IsNumeric accepts. Being Shared and named IsNumeric,
            ' this function is what unqualified IsNumeric calls inside the class resolve to, so
            ' the library call must stay qualified.
            Return ((aValue = XmlConvert.ToString(Single.NaN)) _
                    OrElse (aValue = XmlConvert.ToString(Single.PositiveInfinity)) _
                    OrElse (aValue = XmlConvert.ToString(Single.NegativeInfinity)) _
                    OrElse (Information.IsNumeric(aValue) = True))
        End Function

        ''' <summary>
        ''' Joins the state text and a detail with a line break; an empty detail gives the state
        ''' text alone, an empty state text gives the detail alone. Example: "Invalid" and "Timeout"
        ''' give "Invalid" NewLine "Timeout".
        ''' </summary>
        Private Shared Function FormatStatusIconToolTip(ByVal aParamStateText As String, ByVal aDetailedText As String) As String

            If aParamStateText Is Nothing Then aParamStateText = String.Empty
            If (Not aDetailedText Is Nothing) AndAlso (aDetailedText.Length > 0) Then
                If aParamStateText.Length = 0 Then Return aDetailedText

                Return aParamStateText & Environment.NewLine & aDetailedText
            Else
                Return aParamStateText
            End If
        End Function

        ''' <summary>
        ''' Builds a comma-separated list with one entry per range: "min..max", or only the value
        ''' when both bounds are equal. Example: mins {"0","5"}, maxes {"10","5"} give "0, 5" as
        ''' "0..10, 5". Zero ranges give "". Both value lists are indexed up to RangeCount - 1, so
        ''' each must hold at least RangeCount items.
        ''' </summary>
        Private Shared Function GetRangeString(ByVal aParameter As IParameterBinding) As String
            Dim minValues As List(Of String)
            Dim maxValues As List(Of String)
            Dim rangeString As String

            rangeString = ""
            For i As Integer = 0 To aParameter.RangeCount - 1
                If i > 0 Then rangeString += ", "
                minValues = aParameter.RangeMinValues
                If Not minValues.Item(i) Is Nothing Then rangeString += minValues.Item(i)
                maxValues = aParameter.RangeMaxValues
                If Not maxValues.Item(i) Is Nothing Then
                    ' A Nothing minimum compares as an empty string here, so a range with only a
                    ' maximum "9" yields "..9".
                    If minValues.Item(i) <> maxValues.Item(i) Then
                        rangeString += ".." + maxValues.Item(i)
                    End If
                End If
            Next
            GetRangeString = rangeString
        End Function

        Private Function GetRangeViolationString(ByVal aParameter As IParameterBinding) As String
            ' The localized range error text and the range list are separated by one space.
            Return (Me.ParStateRangeErr & " " & GetRangeString(aParameter))
        End Function

        ''' <summary>
        ''' Takes Object so it serves both the Image maps and the Icon map; an icon is turned into a
        ''' new Bitmap from its handle on each call, and any other type or Nothing gives Nothing.
        ''' </summary>
        Private Function ConvertToImage(ByVal aIcon As Object) As Drawing.Image
            If TypeOf (aIcon) Is Drawing.Image Then
                Return CType(aIcon, Drawing.Image)
            ElseIf TypeOf (aIcon) Is Drawing.Icon Then
                Return Drawing.Bitmap.FromHicon(CType(aIcon, Drawing.Icon).Handle)
            Else
                Return Nothing
            End If
        End Function

#End Region ' Private methods

#Region "Public methods"

        Public Sub LoadLanguageTexts(ByVal aOriginator As INotificationBinding)
            If aOriginator Is Nothing Then Throw New ArgumentException("aOriginator")

            ' Each field below finds its text by name through Array.IndexOf, so the order of this
            ' array does not matter, but the returned Texts array must be parallel to it. A new
            ' text needs an entry here, a field and an assignment below.
            Dim TextIds As String() = _
                    New String() _
                    {"ParCntMnDefault", "ParCntMnPersistent", "ParCntMnHelp", "ParCntMnMax", "ParCntMnMin", "ParCntMnRange", _
                     "ParStateChanged", "ParStateInsecure", "ParStateInvalidErr", "ParStateRangeErr", _
                     "ParStateComErr", "ParStateDeviceErr", "ParStateConfValidationErr", "ParStateDevAnyErr", "ParStateInvSelectErr", _
                     "ParBtnOpen", "ParBtnClose", "ParBtnAction", "ParBtnExecute", _
                     "ParTimeStampToolTip", _
                     "ParGrdHdrLabel", "ParGrdHdrStatusIcon", "ParGrdHdrSourceIcon", "ParGrdHdrValueIcon", "ParGrdHdrParameterIcon", "ParGrdHdrValue", "ParGrdHdrUnit"}
            Dim Texts As String()

            Texts = aOriginator.GetDictionaryTexts("STRING", TextIds)
            ' A missing dictionary only produces a warning trace; the fields keep their earlier
            ' values.
            If Texts Is Nothing Then
                aOriginator.Trace("Could not read language dependent texts", MethodBase.GetCurrentMethod, TSeverity.Warning)
            Else
                Me.ParCntMnDefault = Texts(Array.IndexOf(Of String)(TextIds, "ParCntMnDefault"))
                Me.ParCntMnPersistent = Texts(Array.IndexOf(Of String)(TextIds, "ParCntMnPersistent"))
                Me.ParCntMnHelp = Texts(Array.IndexOf(Of String)(TextIds, "ParCntMnHelp"))
                Me.ParCntMnMax = Texts(Array.IndexOf(Of String)(TextIds, "ParCntMnMax"))
                Me.ParCntMnMin = Texts(Array.IndexOf(Of String)(TextIds, "ParCntMnMin"))
                Me.ParCntMnRange = Texts(Array.IndexOf(Of String)(TextIds, "ParCntMnRange"))

                Me.ParStateChanged = Texts(Array.IndexOf(Of String)(TextIds, "ParStateChanged"))
                Me.ParStateInsecure = Texts(Array.IndexOf(Of String)(TextIds, "ParStateInsecure"))
                Me.ParStateInvalidErr = Texts(Array.IndexOf(Of String)(TextIds, "ParStateInvalidErr"))
                Me.ParStateRangeErr = Texts(Array.IndexOf(Of String)(TextIds, "ParStateRangeErr"))
                Me.ParStateComErr = Texts(Array.IndexOf(Of String)(TextIds, "ParStateComErr"))
                Me.ParStateDeviceErr = Texts(Array.IndexOf(Of String)(TextIds, "ParStateDeviceErr"))
                Me.ParStateConfValidationErr = Texts(Array.IndexOf(Of String)(TextIds, "ParStateConfValidationErr"))
                Me.ParStateDevAnyErr = Texts(Array.IndexOf(Of String)(TextIds, "ParStateDevAnyErr"))
                Me.ParStateInvSelectErr = Texts(Array.IndexOf(Of String)(TextIds, "ParStateInvSelectErr"))

                Me.ParBtnOpen = Texts(Array.IndexOf(Of String)(TextIds, "ParBtnOpen"))
                Me.ParBtnClose = Texts(Array.IndexOf(Of String)(TextIds, "ParBtnClose"))
                Me.ParBtnAction = Texts(Array.IndexOf(Of String)(TextIds, "ParBtnAction"))
                Me.ParBtnExecute = Texts(Array.IndexOf(Of String)(TextIds, "ParBtnExecute"))
                Me.ParTimeStampToolTip = Texts(Array.IndexOf(Of String)(TextIds, "ParTimeStampToolTip"))

                Me.ParGrdHdrLabel = Texts(Array.IndexOf(Of String)(TextIds, "ParGrdHdrLabel"))
                Me.ParGrdHdrStatusIcon = Texts(Array.IndexOf(Of String)(TextIds, "ParGrdHdrStatusIcon"))
                Me.ParGrdHdrSourceIcon = Texts(Array.IndexOf(Of String)(TextIds, "ParGrdHdrSourceIcon"))
                Me.ParGrdHdrValueIcon = Texts(Array.IndexOf(Of String)(TextIds, "ParGrdHdrValueIcon"))
                Me.ParGrdHdrParameterIcon = Texts(Array.IndexOf(Of String)(TextIds, "ParGrdHdrParameterIcon"))
                Me.ParGrdHdrValue = Texts(Array.IndexOf(Of String)(TextIds, "ParGrdHdrValue"))
                Me.ParGrdHdrUnit = Texts(Array.IndexOf(Of String)(TextIds, "ParGrdHdrUnit"))
            End If
        End Sub


        Public Function GetActionText(ByVal aParameter As IParameterBinding) As String
            ' When a parameter is both an action and an execute parameter, the action text wins.
            If aParameter.IsAction Then
                Return Me.ParBtnAction
            ElseIf aParameter.IsExecute Then
                Return Me.ParBtnExecute
            Else
                Return String.Empty
            End If
        End Function


        ''' <summary>
        ''' Values outside the handled members give String.Empty, as in the other enum-to-text
        ''' getters below.
        ''' </summary>
        Public Function GetButtonExternControlText(ByVal aButtonType As ButtonExternalControl) As String
            Select Case aButtonType
                Case ButtonExternalControl.Open
                    Return Me.ParBtnOpen
                Case ButtonExternalControl.Close
                    Return Me.ParBtnClose
                Case Else
                    Return String.Empty
            End Select
        End Function

        Public Function GetGridHeaderText(ByVal aColumn As GridColumn) As String
            Select Case aColumn
                Case GridColumn.Label
                    Return Me.ParGrdHdrLabel
                Case GridColumn.StatusIcon
                    Return Me.ParGrdHdrStatusIcon
                Case GridColumn.SourceIcon
                    Return Me.ParGrdHdrSourceIcon
                Case GridColumn.ValueIcon
                    Return Me.ParGrdHdrValueIcon
                Case GridColumn.ParameterIcon
                    Return Me.ParGrdHdrParameterIcon
                Case GridColumn.Value
                    Return Me.ParGrdHdrValue
                Case GridColumn.Unit
                    Return Me.ParGrdHdrUnit
                Case Else
                    Return String.Empty
            End Select
        End Function

        Public Function GetMenuText(ByVal aEntry As MenuEntry) As String
            Select Case aEntry
                Case MenuEntry.MnHelp
                    Return Me.ParCntMnHelp
                Case MenuEntry.MnDefault
                    Return Me.ParCntMnDefault
                Case MenuEntry.MnPersistent
                    Return Me.ParCntMnPersistent
                Case MenuEntry.MnRange
                    Return Me.ParCntMnRange
                Case MenuEntry.MnMin
                    Return Me.ParCntMnMin
                Case MenuEntry.MnMax
                    Return Me.ParCntMnMax
                Case Else
                    Return String.Empty
            End Select
        End Function

        Public Function GetLabelText(ByVal aParameter As IParameterBinding) As String
            Return aParameter.UiLabel
        End Function

        ''' <summary>
        ''' Returns the help text followed by the tooltip text on a new line, e.g. "Speed" and "rpm"
        ''' give "Speed" NewLine "rpm". Through aValueToolTip it also returns the time stamp
        ''' tooltip, prefixed by that help text.
        ''' </summary>
        Public Function GetHelpText(ByVal aParameter As IParameterBinding, ByRef aValueToolTip As String) As String
            Dim Help As String
            Dim ToolTip As String
            Dim TimeStamp As DateTime

            Help = aParameter.Help
            ToolTip = aParameter.ToolTipText
            If ToolTip <> "" Then
                If Help <> "" Then Help = Help + Environment.NewLine
                Help = Help + ToolTip
            End If
            TimeStamp = aParameter.TimeStamp
            ' DateTime.MinValue means the parameter has no time stamp, so the value tooltip is
            ' cleared.
            If Not (TimeStamp = DateTime.MinValue) Then
                If Me.ParTimeStampToolTip <> "" Then
                    TimeStamp = TimeStamp.ToLocalTime()
                    ' ParTimeStampToolTip is used as a composite format string with the local time
                    ' stamp as {0}; an empty format text clears the value tooltip instead.
                    aValueToolTip = String.Format(Me.ParTimeStampToolTip, TimeStamp)
                    If Help <> "" Then
                        aValueToolTip = Help + Environment.NewLine + aValueToolTip
                    End If
                Else
                    aValueToolTip = String.Empty
                End If
            Else
                aValueToolTip = String.Empty
            End If
            Return Help
        End Function

        ''' <summary>
        ''' Ok picks the source image, every other state picks the state image; a missing key in
        ''' either map gives Nothing.
        ''' </summary>
        Public Function GetParameterStatusImage(ByVal aParameter As IParameterBinding, ByVal aParameterState As ParameterState) As Drawing.Image
            If aParameterState = ParameterState.Ok Then
                Dim Source As ParameterSource

                Source = aParameter.Source
                If Me._SourceImageList.ContainsKey(Source) Then
                    Return Me.ConvertToImage(Me._SourceImageList.Item(Source))
                End If
            Else
                If Me._StatusImageList.ContainsKey(aParameterState) Then
                    Return Me.ConvertToImage(Me._StatusImageList.Item(aParameterState))
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' For InvalidValue the error flags are tested in order command, communication, device, out
        ''' of range, and the first one set decides the text. Ok, Cleared and any state not listed
        ''' give an empty tooltip.
        ''' </summary>
        Public Function GetParameterStatusToolTip(ByVal aParameter As IParameterBinding, ByVal aParameterState As ParameterState) As String

            Dim ToolTip As String = String.Empty

            Select Case aParameterState
                Case ParameterState.Ok
                    ToolTip = String.Empty
                Case ParameterState.Modified
                    ToolTip = Me.ParStateChanged
                Case ParameterState.InvalidValue
                    ToolTip = Me.ParStateInvalidErr
                    If aParameter.IsCommandError Then
                        ' A command error replaces the generic invalid-value text, and the
                        ' parameter's own error text is appended.
                        ToolTip = Me.ParStateConfValidationErr
                        ToolTip = FormatStatusIconToolTip(ToolTip, aParameter.StateErrorText)
                    ElseIf aParameter.IsCommunicationError Then
                        ToolTip = Me.ParStateComErr
                        ToolTip = FormatStatusIconToolTip(ToolTip, aParameter.StateErrorText)
                    ElseIf aParameter.IsDeviceError Then
                        ToolTip = Me.ParStateDeviceErr
                        ' A device error without its own error text falls back to the generic
                        ' device error text.
                        If aParameter.StateErrorText.Length > 0 Then
                            ToolTip = FormatStatusIconToolTip(ToolTip, aParameter.StateErrorText)
                        Else
                            ToolTip = FormatStatusIconToolTip(ToolTip, Me.ParStateDevAnyErr)
                        End If
                    ElseIf aParameter.IsOutOfRange Then
                        ' A Selection parameter out of range shows the invalid-selection text
                        ' instead of a range list, since its ranges are not shown as min/max.
                        If aParameter.Style = ParameterStyle.Selection Then
                            ToolTip = FormatStatusIconToolTip(ToolTip, Me.ParStateInvSelectErr)
                        Else
                            ToolTip = FormatStatusIconToolTip(ToolTip, GetRangeViolationString(aParameter))
                        End If
                    Else
                        ' With no error flag set, the parameter's own error text is appended only
                        ' when it is not empty.
                        If aParameter.StateErrorText.Length > 0 Then
                            ToolTip = FormatStatusIconToolTip(ToolTip, aParameter.StateErrorText)
                        End If
                    End If
                Case ParameterState.InsecureValue
                    ToolTip = Me.ParStateInsecure
                Case ParameterState.Cleared
                    ToolTip = String.Empty
            End Select
            Return ToolTip
        End Function

        ''' <summary>Gets corresponding image from value image list or null if no image list or corresponding image available.</summary>
        ''' <param name="anIndex">index for associated image from value image list like in property ImageID of internal parameter</param>
        ''' <returns>Gets corresponding image from value image list or null</returns>
        ''' <remarks>First, it will return null if no value image list is available. Second, it will return null if anIndex is not equal to -1, but value image list doesn't contain element with this index.</remarks>
        Public Function GetImageFromValueImageList(ByVal anIndex As Integer) As Drawing.Image
            ' -1 means no image for the value and gives Nothing without touching the map.
            If anIndex <> -1 Then
                Dim key As String = anIndex.ToString(CultureInfo.InvariantCulture)
                If (Me._ValueImageList Is Nothing) OrElse (Not Me._ValueImageList.ContainsKey(key)) Then Return Nothing
                Return ConvertToImage(Me._ValueImageList.Item(key))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns False only for styles other than ReadOnly, Selection and Display, leaving both
        ''' ByRef outputs untouched. The new state is computed locally and never written back;
        ''' callers see only the icon and tooltip. A failed check gives InvalidValue; a valid value
        ''' equal to the persistent value gives Ok; any other valid value gives Modified.
        ''' </summary>
        Public Function EvaluateNewValueStatus(ByVal aNewValue As String, ByVal aParameter As IParameterBinding, _
                                               ByRef aStatusIcon As Drawing.Image, ByRef aStatusIconToolTip As String) As Boolean
            Dim ParamState As ParameterState
            Dim NewParamState As ParameterState
            Dim TextLength As Integer

            If aParameter Is Nothing Then Throw New ArgumentNullException("aParameter")

            ' Nothing is treated as an empty string so the Length and Equals calls below cannot
            ' fail on it.
            If aNewValue Is Nothing Then aNewValue = String.Empty

            ParamState = aParameter.State
            NewParamState = ParamState
            Select Case aParameter.Style
                Case ParameterStyle.[ReadOnly]
                    If aParameter.IsNumeric Then
                        ' A numeric parameter must first parse as a number; text that does not
                        ' gets the invalid-value text without any range list.
                        If IsNumeric(aNewValue) Then
                            If aParameter.ValidateValue(aNewValue) Then
                                If aNewValue.Equals(aParameter.PersistentValue) Then
                                    ' Exception to Ok: when the value also equals the current
                                    ' Value and the parameter is already InvalidValue, the state
                                    ' stays InvalidValue and its tooltip is rebuilt.
                                    If aNewValue.Equals(aParameter.Value) AndAlso ParamState = ParameterState.InvalidValue Then
                                        ' Keep current tool tip (if any), because value didn't changed.
                                        aStatusIconToolTip = GetParameterStatusToolTip(aParameter, NewParamState)
                                    Else
                                        NewParamState = ParameterState.Ok
                                        aStatusIconToolTip = String.Empty
                                    End If
                                Else
                                    NewParamState = ParameterState.Modified
                                    aStatusIconToolTip = Me.ParStateChanged
                                End If
                            Else
                                NewParamState = ParameterState.InvalidValue
                                ' A numeric value that fails validation shows the allowed ranges,
                                ' e.g. the invalid-value text then the range error with "0..10".
                                aStatusIconToolTip = FormatStatusIconToolTip(Me.ParStateInvalidErr, GetRangeViolationString(aParameter))
                            End If
                        Else
                            NewParamState = ParameterState.InvalidValue
                            aStatusIconToolTip = Me.ParStateInvalidErr
                        End If
                    Else
                        TextLength = aParameter.TextLength
                        ' A TextLength of -1 or 0 means no length limit. Example: TextLength 4 and
                        ' "12345" give InvalidValue with the plain invalid-value text.
                        If TextLength = -1 OrElse TextLength = 0 OrElse aNewValue.Length <= TextLength Then
                            If aParameter.ValidateValue(aNewValue) Then
                                If aNewValue.Equals(aParameter.PersistentValue) Then
                                    If aNewValue.Equals(aParameter.Value) AndAlso ParamState = ParameterState.InvalidValue Then
                                        ' Keep current tool tip (if any), because value didn't changed.
                                        aStatusIconToolTip = GetParameterStatusToolTip(aParameter, NewParamState)
                                    Else
                                        NewParamState = ParameterState.Ok
                                        aStatusIconToolTip = String.Empty
                                    End If
                                Else
                                    NewParamState = ParameterState.Modified
                                    aStatusIconToolTip = Me.ParStateChanged
                                End If
                            Else
                                NewParamState = ParameterState.InvalidValue
                                aStatusIconToolTip = FormatStatusIconToolTip(Me.ParStateInvalidErr, GetRangeViolationString(aParameter))
                            End If
                        Else
                            NewParamState = ParameterState.InvalidValue
                            aStatusIconToolTip = Me.ParStateInvalidErr
                        End If
                    End If
                    ' The icon follows the new state, so an Ok result shows the source image
                    ' rather than a state image.
                    aStatusIcon = GetParameterStatusImage(aParameter, NewParamState)
                    Return True
                Case ParameterStyle.Selection, ParameterStyle.Display
                    ' Selection and Display skip the numeric and length checks; a failed
                    ' validation shows the invalid-selection text instead of ranges.
                    If aParameter.ValidateValue(aNewValue) Then
                        If aNewValue.Equals(aParameter.PersistentValue) Then
                            If aNewValue.Equals(aParameter.Value) AndAlso ParamState = ParameterState.InvalidValue Then
                                ' Keep current tool tip (if any), because value didn't changed.
                                aStatusIconToolTip = GetParameterStatusToolTip(aParameter, NewParamState)
                            Else
                                NewParamState = ParameterState.Ok
                                aStatusIconToolTip = String.Empty
                            End If
                        Else
                            NewParamState = ParameterState.Modified
                            aStatusIconToolTip = Me.ParStateChanged
                        End If
                    Else
                        NewParamState = ParameterState.InvalidValue
                        aStatusIconToolTip = FormatStatusIconToolTip(Me.ParStateInvalidErr, Me.ParStateInvSelectErr)
                    End If
                    aStatusIcon = GetParameterStatusImage(aParameter, NewParamState)
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <param name="aContextMenu">A context menu to add items to it. They will be opened in the data viewer component. Make sure, all menu items are previously cleared.</param>
        ''' <param name="aNodeItem">Contains meta information of the parameter.</param>
        ''' <param name="aMenuHelp_Click">Context menu handler to open help.</param>
        ''' <param name="aMenuDef_Click">Context menu handler to assign default value.</param>
        ''' <param name="aMenuPers_Click">Context menu handler to assign persistent value.</param>
        ''' <param name="aMenuMin_Click">Context menu handler to assign minimum value.</param>
        ''' <param name="aMenuMax_Click">Context menu handler to assign maximum value.</param>
        Public Sub BuildContextMenu(ByVal aContextMenu As Windows.Forms.ContextMenu, ByVal aNodeItem As IGroupItemBinding, _
                                    ByVal aMenuHelp_Click As System.EventHandler, _
                                    ByVal aMenuDef_Click As System.EventHandler, _
                                    ByVal aMenuPers_Click As System.EventHandler, _
                                    ByVal aMenuMin_Click As System.EventHandler, _
                                    ByVal aMenuMax_Click As System.EventHandler)
            Dim menuItem As Windows.Forms.MenuItem
            Dim menuItemCollection As Windows.Forms.Menu.MenuItemCollection

            ' With no node item the menu is left as it was; otherwise its items are cleared below,
            ' so earlier entries never remain.
            If aNodeItem Is Nothing Then Return

            Dim Parameter As IParameterBinding = aNodeItem.GetParameter
            menuItemCollection = aContextMenu.MenuItems
            menuItemCollection.Clear()
            ' The help entry is always added first and shows F1 as its shortcut.
            menuItem = menuItemCollection.Add(Me.GetMenuText(MenuEntry.MnHelp))
            menuItem.Shortcut = Windows.Forms.Shortcut.F1
            menuItem.ShowShortcut = True
            AddHandler menuItem.Click, aMenuHelp_Click

            If Not Parameter.DefaultValue Is Nothing Then
                Dim Default_item As Windows.Forms.MenuItem

                ' Menu Item
                Default_item = menuItemCollection.Add(Me.GetMenuText(MenuEntry.MnDefault) + Parameter.DefaultValue)
                Default_item.Enabled = aNodeItem.IsEditable
                AddHandler Default_item.Click, aMenuDef_Click
            End If
            If Not Parameter.PersistentValue Is Nothing Then
                Dim Persistent_item As Windows.Forms.MenuItem

                Persistent_item = menuItemCollection.Add(Me.GetMenuText(MenuEntry.MnPersistent) + Parameter.PersistentValue)
                Persistent_item.Enabled = aNodeItem.IsEditable

                AddHandler Persistent_item.Click, aMenuPers_Click
            End If
            ' A non-numeric ReadOnly parameter gets its ranges as one disabled summary item; other
            ' styles except Selection get clickable min/max items per range, and Selection gets no
            ' range items at all.
            If Parameter.Style = ParameterStyle.[ReadOnly] And Not Parameter.IsNumeric Then
                Dim RangeString As String

                RangeString = GetRangeString(Parameter)
                If RangeString <> "" Then
                    Dim rangeItem As Windows.Forms.MenuItem

                    rangeItem = menuItemCollection.Add(Me.GetMenuText(MenuEntry.MnRange) + RangeString)
                    rangeItem.Enabled = False
                End If
            ElseIf Parameter.Style <> ParameterStyle.Selection Then
                Dim range As Windows.Forms.MenuItem
                Dim itemCollection As Windows.Forms.Menu.MenuItemCollection

                For i As Integer = 0 To Parameter.RangeCount - 1
                    ' With more than one range, each range gets its own submenu titled with the
                    ' range label plus the index, whose first child is a hidden item carrying the
                    ' index as text; with one range the items go straight into the top menu.
                    If Parameter.RangeCount > 1 Then
                        ' Merke mns als neues item - der dummy muss zuerst angeheftet werden.
                        range = menuItemCollection.Add(Me.GetMenuText(MenuEntry.MnRange) + i.ToString)
                        itemCollection = range.MenuItems
                        itemCollection.Add(i.ToString()).Visible = False
                    Else
                        itemCollection = menuItemCollection
                    End If

                    Dim minPresent As Boolean
                    Dim maxPresent As Boolean
                    Dim isUnique As Boolean

                    minPresent = Not (Parameter.RangeMinValues.Item(i) Is Nothing)
                    maxPresent = Not (Parameter.RangeMaxValues.Item(i) Is Nothing)
                    isUnique = False
                    If minPresent And maxPresent Then
                        ' Equal bounds give a single item showing that value, bound to the minimum
                        ' handler.
                        isUnique = (Parameter.RangeMinValues.Item(i) = Parameter.RangeMaxValues.Item(i))

                        If isUnique Then
                            Dim uniqueItem As Windows.Forms.MenuItem

                            uniqueItem = itemCollection.Add(Parameter.RangeMinValues.Item(i))
                            uniqueItem.Enabled = aNodeItem.IsEditable

                            AddHandler uniqueItem.Click, aMenuMin_Click
                        End If
                    End If
                    ' Otherwise separate Min and Max items are added for whichever bounds exist,
                    ' each enabled only when the node is editable.
                    If Not isUnique Then
                        If minPresent Then
                            Dim minItem As Windows.Forms.MenuItem

                            minItem = itemCollection.Add(Me.GetMenuText(MenuEntry.MnMin) + Parameter.RangeMinValues.Item(i))
                            minItem.Enabled = aNodeItem.IsEditable

                            AddHandler minItem.Click, aMenuMin_Click
                        End If
                        If maxPresent Then
                            Dim maxItem As Windows.Forms.MenuItem

                            maxItem = itemCollection.Add(Me.GetMenuText(MenuEntry.MnMax) + Parameter.RangeMaxValues.Item(i))
                            maxItem.Enabled = aNodeItem.IsEditable

                            AddHandler maxItem.Click, aMenuMax_Click
                        End If
                    End If
                Next
            End If
        End Sub

#End Region ' Public methods

#Region "Public subtypes"
        Public Enum MenuEntry
            MnHelp
            MnDefault
            MnPersistent
            MnRange
            MnMin
            MnMax
        End Enum

        Public Enum ButtonExternalControl
            Close
            Open
        End Enum

        Public Enum GridColumn
            Label
            StatusIcon
            SourceIcon
            ValueIcon
            ParameterIcon
            Value
            Unit
        End Enum
#End Region ' Public subtypes

    End Class 'ParameterStateProvider

End Namespace

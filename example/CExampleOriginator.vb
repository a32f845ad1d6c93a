Imports System.Reflection

''' <summary>
''' The caller's side of the binding: texts, edits, actions and reports. Each call prints one line on
''' standard output and keeps it in Log.
''' </summary>
Public Class CExampleOriginator
    Implements INotificationBinding

    ''' <summary>
    ''' Texts handed out by GetDictionaryTexts for the "STRING" dictionary. Lookup is by exact key
    ''' through the indexer, so a requested key that is not listed here throws KeyNotFoundException
    ''' instead of yielding a blank text.
    ''' </summary>
    Private Shared ReadOnly m_Texts As New Dictionary(Of String, String) From {
        {"ParCntMnDefault", "Default: "}, {"ParCntMnPersistent", "Stored: "}, {"ParCntMnHelp", "Help"},
        {"ParCntMnMax", "Max: "}, {"ParCntMnMin", "Min: "}, {"ParCntMnRange", "Range "},
        {"ParStateChanged", "Changed"}, {"ParStateInsecure", "Insecure value"}, {"ParStateInvalidErr", "Invalid value"},
        {"ParStateRangeErr", "Allowed:"}, {"ParStateComErr", "Communication error"}, {"ParStateDeviceErr", "Device error"},
        {"ParStateConfValidationErr", "Command error"}, {"ParStateDevAnyErr", "Unknown device error"},
        {"ParStateInvSelectErr", "Not in the list"}, {"ParBtnOpen", "Open"}, {"ParBtnClose", "Close"},
        {"ParBtnAction", "Run"}, {"ParBtnExecute", "Execute"}, {"ParTimeStampToolTip", "Set at {0:T}"},
        {"ParGrdHdrLabel", "Parameter"}, {"ParGrdHdrStatusIcon", "Status"}, {"ParGrdHdrSourceIcon", "Source"},
        {"ParGrdHdrValueIcon", "Value icon"}, {"ParGrdHdrParameterIcon", "Icon"}, {"ParGrdHdrValue", "Value"},
        {"ParGrdHdrUnit", "Unit"}}

    ''' <summary>
    ''' The host whose controls are refreshed after an edit.
    ''' </summary>
    Public Host As CParameterControlHost
    ''' <summary>
    ''' What DoPreEdit answers.
    ''' </summary>
    Public AllowEdit As Boolean = True
    ''' <summary>
    ''' Every line passed to Report, kept in call order. Nothing in this class clears it, so it
    ''' grows for as long as the originator lives.
    ''' </summary>
    Public ReadOnly Log As New List(Of String)

    ''' <summary>
    ''' Every callback below reports through here, so Log and standard output always hold the same
    ''' lines in the same order.
    ''' </summary>
    Private Sub Report(ByVal aLine As String)
        Log.Add(aLine)
        Console.WriteLine(aLine)
    End Sub

    ''' <summary>
    ''' The request is logged before the dictionary name is checked, so requests that get no answer
    ''' still appear. Any dictionary other than "STRING" gets Nothing. For "STRING" the result runs
    ''' parallel to aKeys; for example, {"ParBtnOpen", "ParBtnClose"} gives {"Open", "Close"}.
    ''' </summary>
    Public Function GetDictionaryTexts(ByVal aDictionary As String, ByVal aKeys() As String) As String() Implements INotificationBinding.GetDictionaryTexts
        Report("GetDictionaryTexts " & aDictionary & ": " & aKeys.Length & " texts")
        If aDictionary <> "STRING" Then Return Nothing
        Return Array.ConvertAll(aKeys, Function(aKey) m_Texts(aKey))
    End Function

    ''' <summary>
    ''' DirectCast only accepts a CExampleParameter; any other IParameterBinding implementation
    ''' throws InvalidCastException. SetValue runs before Report, so the logged State is the one
    ''' just computed. Without a Host, only the model changes and no control is refreshed.
    ''' </summary>
    Public Sub EditParameterValue(ByVal aParameter As IParameterBinding, ByVal aValue As String) Implements INotificationBinding.EditParameterValue
        Dim lParameter As CExampleParameter = DirectCast(aParameter, CExampleParameter)
        lParameter.SetValue(aValue)
        Report("EditParameterValue " & aParameter.Name & "=" & aValue & " " & lParameter.State.ToString())
        If Host IsNot Nothing Then Host.UpdateData(UpdateDataAction.UpdateAll)
    End Sub

    ''' <summary>
    ''' Runs the private function CExampleFunctions.RunAction of this program and says whether it ran.
    ''' </summary>
    Public Function DoParameterAction(ByVal aParameter As IParameterBinding) As Boolean Implements INotificationBinding.DoParameterAction
        ' The function is found by this assembly's simple name and by CExampleFunctions' full type
        ' name followed by ".RunAction". Renaming or moving that class or method therefore breaks
        ' the lookup.
        Dim lFunction As CPrivateFunction = CPrivateFunction.CreateFromAssembly(GetType(CExampleFunctions).Assembly.GetName().Name, _
                                                                               GetType(CExampleFunctions).FullName & ".RunAction", _
                                                                               Application.StartupPath)
        Dim lResult As Object = Nothing
        ' AndAlso skips Execute when the lookup gave Nothing, and lRan is then False. Otherwise
        ' lRan is the Boolean that GetValue returns. The argument array is empty, so RunAction
        ' reports 0 arguments.
        Dim lRan As Boolean = lFunction IsNot Nothing AndAlso lFunction.Execute(New IFunctionArgument() {}, Nothing).GetValue(lResult)
        Report("DoParameterAction " & aParameter.Name & ": " & If(lRan, CStr(lResult), "not run"))
        Return lRan
    End Function

    ''' <summary>
    ''' The answer comes straight from AllowEdit, so setting AllowEdit to False makes every pre-edit
    ''' check refuse. The answer is logged with the parameter name.
    ''' </summary>
    Public Function DoPreEdit(ByVal aParameter As IParameterBinding) As Boolean Implements INotificationBinding.DoPreEdit
        Report("DoPreEdit " & aParameter.Name & ": " & AllowEdit.ToString())
        Return AllowEdit
    End Function

    ''' <summary>
    ''' Line breaks become spaces so that each trace stays a single line in Log and on the console.
    ''' aMethod is not used.
    ''' </summary>
    Public Sub Trace(ByVal aMessage As String, ByVal aMethod As MethodBase, Optional ByVal aSeverity As TSeverity = TSeverity.sevNormal) Implements INotificationBinding.Trace
        Report("Trace " & aSeverity.ToString() & ": " & aMessage.Replace(Environment.NewLine, " "))
    End Sub

    ''' <summary>
    ''' aMethod.Name is read, so aMethod must not be Nothing.
    ''' </summary>
    Public Sub Exception(ByVal aException As Exception, ByVal aMethod As MethodBase) Implements INotificationBinding.Exception
        Report("Exception in " & aMethod.Name & ": " & aException.Message)
    End Sub

    ''' <summary>
    ''' No dialog is shown. Whatever buttons or icon are asked for, the answer is always
    ''' DialogResult.OK, so a caller that asks a question always takes its OK branch.
    ''' </summary>
    Public Function Message(ByVal aMethod As MethodBase, ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, _
                            Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, _
                            Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, _
                            Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                            Optional ByVal aHelpFile As String = Nothing, _
                            Optional ByVal aHelpContext As String = Nothing) As DialogResult Implements INotificationBinding.Message
        Report("Message: " & aMsgText)
        Return DialogResult.OK
    End Function

End Class

''' <summary>
''' The example's private functions, found and run by CPrivateFunction.
''' </summary>
Public Class CExampleFunctions

    ''' <summary>
    ''' Builds its text from the argument count and the current time in the culture's long-time
    ''' pattern "T"; with a pattern like HH:mm:ss this gives, for example, "ran with 0 arguments at
    ''' 14:05:09". aArguments must not be Nothing. aEnvironment is not used.
    ''' </summary>
    Public Shared Function RunAction(ByVal aArguments() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment) As Object
        Return "ran with " & aArguments.Length & " arguments at " & Date.Now.ToString("T")
    End Function

End Class

Imports System.IO
Imports System.Reflection
Imports ICS.Libraries.ProcessModel

''' <summary>
''' Private functions that the tests load by name through CRemoteLoader and CPrivateFunction.
''' </summary>
Public Class CTestFunctions
    Implements IExternGUIControl

    ''' <summary>
    ''' Returns a fresh CTestFunctions, which implements IExternGUIControl, so
    ''' CExternControl.CreateControl accepts it; the test at 148 also calls it with both slots
    ''' Nothing, since it reads neither parameter.
    ''' </summary>
    Public Shared Function MakeControl(ByVal aArguments() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment) As Object
        Return New CTestFunctions
    End Function

    ''' <summary>
    ''' Builds its text from the argument count, so a one-element array gives "text 1"; reading
    ''' Length of a Nothing array raises NullReferenceException.
    ''' </summary>
    Public Shared Function MakeText(ByVal aArguments() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment) As Object
        Return "text " & aArguments.Length
    End Function

    ''' <summary>
    ''' Declared As Integer rather than Object, so the loader reports TypeCode.Int32, Create returns
    ''' 0 for it and CreateFromAssembly yields Nothing.
    ''' </summary>
    Public Shared Function Count(ByVal aArguments() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment) As Integer
        Return aArguments.Length
    End Function

    ''' <summary>
    ''' Throws on every call, so the tests can check that a failed invoke returns False, leaves the
    ''' caller's result unchanged and makes Execute give CProcessValue.Empty.
    ''' </summary>
    Public Shared Function Fail(ByVal aArguments() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment) As Object
        Throw New InvalidOperationException("failed")
    End Function

    ''' <summary>
    ''' Has no parameters and no return value; the tests expect TypeCode.Empty for it and look it up
    ''' by the shorter name "CTestFunctions.Nothing1".
    ''' </summary>
    Public Shared Sub Nothing1()
    End Sub
End Class

Public Class PrivateFunctionTests

    ''' <summary>
    ''' Name of the assembly that holds CTestFunctions, passed to LoadAssembly, Create and
    ''' CreateFromAssembly.
    ''' </summary>
    Private Const cModule As String = "MIDETRADTM.Tests"
    ''' <summary>
    ''' Ends in a dot so a method name can be appended directly, e.g. cClass &amp; "Count" gives
    ''' "MIDETRA.DTM.Tests.CTestFunctions.Count".
    ''' </summary>
    Private Const cClass As String = "MIDETRA.DTM.Tests.CTestFunctions."

    <Fact>
    Public Sub LabelFormatter_DropsMissingParts()
        Dim lFormatter As New CLabelFormatter
        ' With the default format a two-part call keeps only the label here, and the three-part
        ' call below wraps the short text in brackets.
        Assert.Equal("Label", lFormatter.BuildLabel("Label", "H1"))
        Assert.Equal("Label [Short]", lFormatter.BuildLabel("Label", "Short", ""))
        ' Under the default format an empty label empties the whole result, whereas the custom
        ' format at 49 still shows the other parts.
        Assert.Equal(String.Empty, lFormatter.BuildLabel("", "H1"))

        ' A format with placeholders is accepted; slot {0} takes the label, {1} the short text and
        ' {2} the last part.
        Assert.True(lFormatter.SetFormatString("{0} ({1}) <{2}>"))
        Assert.Equal("Label (Short) <H1>", lFormatter.BuildLabel("Label", "Short", "H1"))
        ' A two-part call puts its second value into the {2} slot and drops "({1})" along with its
        ' space.
        Assert.Equal("Label <H1>", lFormatter.BuildLabel("Label", "H1"))
        Assert.Equal("Label", lFormatter.BuildLabel("Label", Nothing))
        Assert.Equal("Label (Short)", lFormatter.BuildLabel("Label", "Short", Nothing))
        Assert.Equal("(Short) <H1>", lFormatter.BuildLabel("", "Short", "H1"))
        Assert.Equal("(Short)", lFormatter.BuildLabel("", "Short", ""))

        ' A format without placeholders, or Nothing, is refused, and the check at 54 shows the
        ' previous format stays in force.
        Assert.False(lFormatter.SetFormatString("no placeholder"))
        Assert.False(lFormatter.SetFormatString(Nothing))
        Assert.Equal("Label (Short) <H1>", lFormatter.BuildLabel("Label", "Short", "H1"))
    End Sub

    <Fact>
    Public Sub CallContext_NestsResolveAndConsumesFlags()
        Dim lContext As New CCallContext
        ' False here means no action was running, so aaLoadFile is taken; True at the next calls
        ' means one was already running.
        Assert.False(lContext.EnterGlobalAction(CCallContext.eAction.aaLoadFile, True))
        Assert.Equal(CCallContext.eAction.aaLoadFile, lContext.CurrentAction)
        ' Another non-resolve action is refused while one runs.
        Assert.True(lContext.EnterGlobalAction(CCallContext.eAction.aaSaveFile, True))
        ' The refused aaSaveFile left aaLoadFile as the current action.
        Assert.Equal(CCallContext.eAction.aaLoadFile, lContext.CurrentAction)
        ' A resolve nests the running action and hands it back when done.
        Assert.True(lContext.EnterGlobalAction(CCallContext.eAction.aaResolve, True))
        Assert.Equal(CCallContext.eAction.aaResolve, lContext.CurrentAction)
        ' Finishing the resolve returns the action it had nested, while CurrentAction itself falls
        ' back to aaUnkown.
        Assert.Equal(CCallContext.eAction.aaLoadFile, lContext.GlobalActionDone(CCallContext.eAction.aaResolved))
        Assert.Equal(CCallContext.eAction.aaUnkown, lContext.CurrentAction)
        ' Two reads give different values, aaLoadFile first and then aaResolved, so each read of
        ' CurrentExtCtrlAction moves it on.
        Assert.Equal(CCallContext.eAction.aaLoadFile, lContext.CurrentExtCtrlAction)
        Assert.Equal(CCallContext.eAction.aaResolved, lContext.CurrentExtCtrlAction)

        ' Without nesting the new action simply replaces the old one.
        lContext.EnterGlobalAction(CCallContext.eAction.aaReadDevice)
        ' True because aaReadDevice was still running; with nesting off aaWriteDevice replaces it.
        Assert.True(lContext.EnterGlobalAction(CCallContext.eAction.aaWriteDevice, False))
        Assert.Equal(CCallContext.eAction.aaWriteDevice, lContext.CurrentAction)
        Assert.Equal(CCallContext.eAction.aaWriteDevice, lContext.GlobalActionDone(CCallContext.eAction.aaWriteDevice))
        ' A second GlobalActionDone for a different action finds nothing running and returns
        ' aaUnkown.
        Assert.Equal(CCallContext.eAction.aaUnkown, lContext.GlobalActionDone(CCallContext.eAction.aaValidateDevice))

        ' A value event enters the private-function action; the change flag latches until read.
        Assert.False(lContext.EnterGlobalAction(IFunctionNotify.ftEvent.ftArgValue, False))
        ' The ftArgValue event maps to aaPrivFuncSetParam.
        Assert.Equal(CCallContext.eAction.aaPrivFuncSetParam, lContext.CurrentAction)
        Assert.True(lContext.IsNotifyChange)
        Assert.False(lContext.IsNotifyChange)
        ' ftArgState returns True because an action is already running and, unlike ftArgValue,
        ' does not set the change flag.
        Assert.True(lContext.EnterGlobalAction(IFunctionNotify.ftEvent.ftArgState, True))
        Assert.False(lContext.IsNotifyChange)
        ' ftNothing is not taken as an action and returns False.
        Assert.False(lContext.EnterGlobalAction(IFunctionNotify.ftEvent.ftNothing, True))

        Assert.Equal(TCurrentAction.acSend, CCallContext.ConvertAction(CCallContext.eAction.aaReadDevice))
        Assert.Equal(TCurrentAction.acUpdateInstanceParameter, CCallContext.ConvertAction(CCallContext.eAction.aaExCtrlApplyData))
        ' aaGetExtControl converts to acFunctionStopped, not to a send or update action.
        Assert.Equal(TCurrentAction.acFunctionStopped, CCallContext.ConvertAction(CCallContext.eAction.aaGetExtControl))
    End Sub

    <Fact>
    Public Sub RemoteLoader_ParsesAssemblyStrings()
        Dim lFull As String = "My.Lib.dll, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null"
        ' With True the ".dll" suffix is stripped but version, culture and token are kept; with
        ' False only the simple name remains.
        Assert.Equal("My.Lib, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null", CRemoteLoader.GetAssemblyString(lFull, True))
        Assert.Equal("My.Lib", CRemoteLoader.GetAssemblyString(lFull, False))
        ' Without a ".dll" suffix the True form still yields only the simple name.
        Assert.Equal("My.Lib", CRemoteLoader.GetAssemblyString("My.Lib, Version=1.0.0.0", True))
        ' With the third flag False a ".resources" name that carries a version gives an empty
        ' string, while the bare name at 101 is returned as is.
        Assert.Equal(String.Empty, CRemoteLoader.GetAssemblyString("My.resources, Version=1.0.0.0", True, False))
        Assert.Equal("My.resources", CRemoteLoader.GetAssemblyString("My.resources", False, False))
        Assert.Equal(String.Empty, New CRemoteLoader(Nothing).GetAssemblyString(""))
    End Sub

    <Fact>
    Public Sub RemoteLoader_ResolvesFromAppPathAndXmlData()
        Dim lLoaded As [Assembly] = GetType(CRemoteLoader).Assembly
        ' An assembly whose full name is already loaded is handed back as the same instance,
        ' whatever folder is given.
        Assert.Same(lLoaded, CRemoteLoader.AssemblyResolve(Path.GetTempPath(), lLoaded.FullName))

        ' A GUID in "N" form gives a unique folder name of 32 hex digits without dashes.
        Dim lDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(lDir, "XMLData"))
        Dim lSource As String = GetType(CProcessValue).Assembly.Location
        File.Copy(lSource, Path.Combine(lDir, "XMLData", "ICS.Libraries.dll"))
        Dim lFound As [Assembly] = CRemoteLoader.AssemblyResolve(lDir, "ICS.Libraries, Version=9.9.9.9, Culture=neutral, PublicKeyToken=null")
        Assert.Equal("ICS.Libraries", lFound.GetName().Name)
        Assert.Null(CRemoteLoader.AssemblyResolve(lDir, "Missing.Library"))
        ' The overload taking several folders gives Nothing for a ".resources" request when its
        ' flag is True.
        Assert.Null(CRemoteLoader.AssemblyResolve(New String() {lDir}, "ICS.Libraries.resources", True))
        Directory.Delete(lDir, True)
    End Sub

    <Fact>
    Public Sub RemoteLoader_FindsAndInvokesFunctionsByName()
        Dim lLoader As New CRemoteLoader(Nothing)
        Assert.Null(lLoader.LoadAssembly("No.Such.Assembly"))
        Dim lAssembly As [Assembly] = lLoader.LoadAssembly(cModule)
        Assert.NotNull(lAssembly)

        ' Seeded with DBNull so the following assertions prove the out value was overwritten.
        Dim lType As TypeCode = TypeCode.DBNull
        Assert.True(lLoader.GetMethodeReturnType(lAssembly, cClass & "Count", lType))
        Assert.Equal(TypeCode.Int32, lType)
        Assert.True(lLoader.GetMethodeReturnType(lAssembly, "CTestFunctions.Nothing1", lType))
        Assert.Equal(TypeCode.Empty, lType)
        ' A namespace prefix that does not match is rejected, though the bare "CTestFunctions."
        ' prefix at 131 was accepted.
        Assert.False(lLoader.GetMethodeReturnType(lAssembly, "Other.CTestFunctions.Count", lType))
        Assert.False(lLoader.GetMethodeReturnType(lAssembly, cClass & "Missing", lType))

        ' Mirrors the public signature: an IFunctionArgument array of two Nothing entries, then
        ' Nothing for the environment.
        Dim lArgs As Object() = {New IFunctionArgument() {Nothing, Nothing}, Nothing}
        Dim lMethod As MethodInfo = lLoader.GetInvokeMethode(lAssembly, cClass & "Count", lArgs, New TypeCode() {TypeCode.Int32})
        Dim lResult As Object = Nothing
        Assert.True(lLoader.InvokeFunction(lMethod, lArgs, lResult))
        Assert.Equal(2, lResult)
        ' Count returns Int32, so asking only for TypeCode.Object finds no method.
        Assert.Null(lLoader.GetInvokeMethode(lAssembly, cClass & "Count", lArgs, New TypeCode() {TypeCode.Object}))
        ' A wrong argument count or a string where the array belongs makes GetInvokeMethode return
        ' Nothing.
        Assert.Null(lLoader.GetInvokeMethode(lAssembly, cClass & "Count", New Object() {lArgs(0)}, Nothing))
        Assert.Null(lLoader.GetInvokeMethode(lAssembly, cClass & "Count", New Object() {"wrong type", Nothing}, Nothing))
        Assert.False(lLoader.InvokeFunction(lLoader.GetInvokeMethode(lAssembly, cClass & "Fail", lArgs, Nothing), lArgs, lResult))
        ' The failed Fail call left lResult at the 2 from the previous call.
        Assert.Equal(2, lResult)
        ' Arguments that are all Nothing are still handed to the method.
        Dim lNoArgs As Object() = {Nothing, Nothing}
        Assert.True(lLoader.InvokeFunction(lLoader.GetInvokeMethode(lAssembly, cClass & "MakeControl", lNoArgs, Nothing), lNoArgs, lResult))
        Assert.IsType(Of CTestFunctions)(lResult)
    End Sub

    <Fact>
    Public Sub PrivateFunction_CreatesExecutesAndUpdates()
        Dim lFunction As New CPrivateFunction
        ' Create returns 1 for an Object-returning function, 0 for one returning another type, and
        ' -1 when the method or assembly is missing.
        Assert.Equal(1, lFunction.Create(cModule, cClass & "MakeText", ""))
        Assert.Equal(0, lFunction.Create(cModule, cClass & "Count", ""))
        Assert.Equal(-1, lFunction.Create(cModule, cClass & "Missing", ""))
        Assert.Equal(-1, lFunction.Create("No.Such.Assembly", cClass & "MakeText", ""))
        Assert.Null(CPrivateFunction.CreateFromAssembly(cModule, cClass & "Count", ""))

        Dim lCreated As CPrivateFunction = CPrivateFunction.CreateFromAssembly(cModule, cClass & "MakeText", "")
        Dim lValue As CProcessValue = lCreated.Execute(New IFunctionArgument() {Nothing}, Nothing)
        Dim lResult As Object = Nothing
        Assert.Equal(TypeCode.String, lValue.DataType)
        Assert.True(lValue.GetValue(lResult))
        Assert.Equal("text 1", lResult)
        ' A Nothing argument array yields the shared CProcessValue.Empty instance.
        Assert.Same(CProcessValue.Empty, lCreated.Execute(Nothing, Nothing))
        Assert.Same(CProcessValue.Empty, CPrivateFunction.CreateFromAssembly(cModule, cClass & "Fail", "").Execute(New IFunctionArgument() {}, Nothing))

        Dim lCalls As Integer = 0
        ' Update runs the delegate and returns True; when the delegate throws it returns False,
        ' and lCalls stays 1.
        Assert.True(CPrivateFunction.Update(Sub(aArgs, aEnv) lCalls += 1, Nothing, Nothing))
        Assert.False(CPrivateFunction.Update(Sub(aArgs, aEnv) Throw New InvalidOperationException("traced"), Nothing, Nothing))
        Assert.Equal(1, lCalls)
    End Sub

    <Fact>
    Public Sub ExternControl_GivesTheFunctionsGuiControlOnly()
        Assert.IsType(Of CTestFunctions)(CExternControl.CreateControl(cModule, cClass & "MakeControl", "", New IFunctionArgument() {}, Nothing))
        ' MakeText returns a string, which does not implement IExternGUIControl, so CreateControl
        ' gives Nothing.
        Assert.Null(CExternControl.CreateControl(cModule, cClass & "MakeText", "", New IFunctionArgument() {}, Nothing))
    End Sub

End Class

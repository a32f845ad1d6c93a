' Finds a named method in an assembly located by module name and checks its return type, then
' later invokes it with function arguments and an application environment and wraps the result in
' a CProcessValue. Create must run first: it stores the module name, method name and found return
' type, and sets the existence flag that Execute checks before doing anything. Execute does not
' reuse the assembly from Create; each call builds a new CRemoteLoader and loads the module again.
' Update is a separate shared helper that runs a PrivFuncDelegate and turns any exception into a
' False result.
Option Explicit On
Option Strict On

Imports MIDETRA.DTM.PrivateFunctions
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports System.Reflection

Namespace Model.PrivateFunctions

Public Class CPrivateFunction

    Public Const MODULE_NAME As String = "ModuleName" ' Assembly Name without file extension
    Public Const FUNCNAME As String = "Name"
    Public Const APPPATH As String = "AppPath"

    Private m_strModuleName As String = ""
    Private m_strName As String = ""
    Private m_Exists As Boolean = False
    ''' <summary>
    ''' Return type found by the last Create, even when it did not match the expected one; stays
    ''' TypeCode.Empty when the module or method lookup fails. Execute passes it as the only
    ''' accepted return type.
    ''' </summary>
    Private m_ReturnType As TypeCode = TypeCode.Empty

    ''' <summary>
    ''' Passed to every CRemoteLoader this instance creates; stays Nothing for instances built with
    ''' the parameterless constructor, including those from CreateFromAssembly.
    ''' </summary>
    Private m_EventLog As IEventLog = Nothing

#Region "LifeTime Management"

    Public Sub New()
    End Sub

    Public Sub New(ByVal aEventLog As IEventLog)
        m_EventLog = aEventLog
    End Sub

#End Region '.Net (De-)Initialization

#Region "Protected interface"

    ''' <summary>
    ''' Returns 1 when the method exists with the expected return type, 0 when it exists with
    ''' another type, and -1 when the module string is empty, the assembly does not load or the
    ''' lookup fails. Example: expected TypeCode.Object, method returns a String, so m_Exists
    ''' becomes False, m_ReturnType becomes String and the result is 0.
    ''' </summary>
    Protected Function Create(ByVal astrModuleName As String, ByVal astrName As String, _
                  ByVal astrAppPath As String, ByVal aReturnType As TypeCode) As Integer
        ' Hold some parameters
        m_strModuleName = astrModuleName
        m_strName = astrName
        ' Reset before the lookup so that a failed Create cannot leave the result of an earlier
        ' call behind and let Execute run.
        m_ReturnType = TypeCode.Empty
        m_Exists = False

        Dim assFunc As [Assembly]
        Dim remLoader As New CRemoteLoader(m_EventLog)

        ' Check if module exists
        Dim strModule As String = CRemoteLoader.GetAssemblyString(m_strModuleName, True)
        If strModule = String.Empty Then Return -1
        assFunc = remLoader.LoadAssembly(strModule)
        If assFunc Is Nothing Then Return -1

        ' Now Search for the public used function name and Get its return value
        Dim returnType As TypeCode = TypeCode.Empty
        If remLoader.GetMethodeReturnType(assFunc, m_strName, returnType) = True Then

            m_Exists = (returnType = aReturnType)
            m_ReturnType = returnType

            ' Function was found
            If m_Exists Then
                Return 1
                ' Function was not found
            Else
                Return 0
            End If

        End If

        ' No function existing with this name, invocation of GetMethodeType failed
        Return -1

    End Function

    Protected Function Execute(ByVal aFuncArguments() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment, ByVal aReturnTypes() As TypeCode) As CProcessValue
        Dim assFunc As [Assembly]
        ' Every failure path in this method returns CProcessValue.Empty, so callers cannot tell
        ' which step failed.
        If m_Exists = False OrElse aFuncArguments Is Nothing Then Return CProcessValue.Empty
        ' Ensure Function to be existing
        Dim remLoader As New CRemoteLoader(m_EventLog)

        ' Check if module exists
        Dim strModule As String = CRemoteLoader.GetAssemblyString(m_strModuleName, True)
        If strModule = String.Empty Then Return CProcessValue.Empty
        assFunc = remLoader.LoadAssembly(strModule)
        If assFunc Is Nothing Then Return CProcessValue.Empty

        ' Now get method
        Dim method As MethodInfo = remLoader.GetInvokeMethode(assFunc, m_strName, New Object() {aFuncArguments, aEnvironment}, aReturnTypes)
        If (method Is Nothing) Then Return CProcessValue.Empty

        ' Execute Private Function
        Dim retval As Object = Nothing
        Dim bRetVal As Boolean = remLoader.InvokeFunction(method, New Object() {aFuncArguments, aEnvironment}, retval)
        If bRetVal = False Then
            Return CProcessValue.Empty
        Else
            Return New CProcessValue(retval)
        End If

    End Function

    Protected ReadOnly Property Exists() As Boolean
        Get
            Return m_Exists
        End Get
    End Property

    Protected ReadOnly Property ReturnType() As TypeCode
        Get
            Return m_ReturnType
        End Get
    End Property

#End Region

#Region "Public interface"

    ' Delegate to provide dynamic binding for Global Private Functions in conjunction with Action Handling
    Public Delegate Sub PrivFuncDelegate(ByVal aParameters() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment)

    ' Helper to execute target function. Call is encapsuled in a try catch.
    Public Shared Function Update(ByVal apFunction As PrivFuncDelegate, ByVal aFuncArgs As IFunctionArgument(), ByVal aEnvironment As IAppEnvironment) As Boolean
        ' Exceptions thrown by the delegate are traced through CTraceLog and reported only as a
        ' False return.
        Try
            apFunction(aFuncArgs, aEnvironment)
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorException(ex)
        End Try
        Return False
    End Function

    Public Function Create(ByVal astrModuleName As String, ByVal astrName As String, _
                ByVal astrAppPath As String) As Integer
        ' Public overload that always requires the method to return TypeCode.Object.
        Return Create(astrModuleName, astrName, astrAppPath, TypeCode.Object)
    End Function

    Public ReadOnly Property ModuleName() As String
        Get
            Return m_strModuleName
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_strName
        End Get
    End Property

    Public Shared Function CreateFromAssembly(ByVal astrModuleName As String, ByVal astrName As String, _
                  ByVal astrAppPath As String) As CPrivateFunction
        Dim pf As New CPrivateFunction
        ' Both 0 (wrong return type) and -1 (not found) give Nothing, so callers only receive
        ' instances whose m_Exists is True.
        If pf.Create(astrModuleName, astrName, astrAppPath, TypeCode.Object) = 1 Then
            Return pf
        Else
            Return Nothing
        End If
    End Function

    Public Function Execute(ByVal aFuncArguments() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment) As CProcessValue
        ' Before a successful Create the recorded type is Empty, but the protected Execute returns
        ' Empty earlier because m_Exists is False.
        Return Execute(aFuncArguments, aEnvironment, New TypeCode() {m_ReturnType})
    End Function

#End Region '.Public interface

End Class 'CPrivateFunction

End Namespace

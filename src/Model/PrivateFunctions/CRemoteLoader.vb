' Finds, loads and calls public static methods in assemblies by reflection. The shared
' AssemblyResolve overloads map an assembly name either to an assembly already loaded in the
' current AppDomain or to a .dll in search folders, using GetAssemblyString to cut the name down
' to its file name part. An instance built with an event log resolves a dotted name such as
' Namespace.Class.Method through GetMethodeReturnType or GetInvokeMethode, then runs the found
' method with InvokeFunction. Most instance methods catch errors, trace them to that log and
' return False or Nothing.
Imports System.Collections.Generic
Imports System.Reflection
Imports System
Imports System.IO

Imports ICS.Libraries.EventLog

Namespace Model.PrivateFunctions

    Public Class CRemoteLoader

        ''' <summary>
        ''' Receives every trace written by the instance methods; the shared methods do not use it.
        ''' </summary>
        Private m_EventLog As IEventLog = Nothing

        ''' <summary>
        ''' Key prefixes of the three fields that follow the name in a full assembly name;
        ''' GetAssemblyString works on a clone of this array because it clears matched entries.
        ''' </summary>
        Private Shared ReadOnly ASSEMBLYKEYS As String() = {"Version", "Culture", "PublicKeyToken"}

        ''' <summary>
        ''' Being private, it keeps outside code from creating a loader without an event log.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal aEventLog As IEventLog)
            MyBase.New()
            m_EventLog = aEventLog
        End Sub

        'split lines and compare the items
        Private Function ExamineString(ByVal aStrA As String, ByVal aStrB As String) As Boolean
            ' Returns True when the dot-separated parts of aStrB equal the last parts of aStrA,
            ' compared from the end. For example, A "X.Y.Z" with B "Y.Z" matches, B "W.Z" fails on
            ' "W", and a B with more parts than A falls through to False. Nothing is treated as an
            ' empty string.
            If IsNothing(aStrA) Then aStrA = ""
            If IsNothing(aStrB) Then aStrB = ""
            Try
                Dim lstrPartsA() As String
                Dim lstrPartsB() As String

                lstrPartsA = aStrA.Split(New Char() {"."c})
                lstrPartsB = aStrB.Split(New Char() {"."c})

                Dim lX As Integer
                Dim lnIndexB As Integer = lstrPartsB.Length - 1
                Dim lnIndexA As Integer = lstrPartsA.Length - 1
                If lnIndexB <= lnIndexA Then
                    For lX = lnIndexB To 0 Step -1
                        If Not lstrPartsB(lX).Equals(lstrPartsA(lnIndexA)) Then
                            Return False
                        End If
                        lnIndexA -= 1
                    Next

                    Return True
                End If
            Catch ex As Exception
                CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
            End Try
            Return False
        End Function

        'split a string
        Private Sub SplitString(ByVal aStrA As String, ByRef aFuncName As String, ByRef aClass As String, ByRef aNameSpace As String)
            ' Splits a dotted name from the right: the last part is the function, the one before
            ' it the class, and all earlier parts, rejoined with dots, the namespace. "A.B.C.Run"
            ' gives Run, C and "A.B", while "Run" alone leaves class and namespace empty. The
            ' outputs are cleared first, so they stay empty if splitting fails.
            aFuncName = ""
            aClass = ""
            aNameSpace = ""
            Try
                Dim lstrParts() As String

                lstrParts = aStrA.Split(New Char() {"."c})

                Dim lnCount As Integer = 1
                Dim lX As Integer
                For lX = lstrParts.Length - 1 To 0 Step -1
                    Select Case lnCount
                        Case 1
                            aFuncName = lstrParts(lX)
                        Case 2
                            aClass = lstrParts(lX)
                        Case 3
                            aNameSpace = lstrParts(lX)
                        Case Else
                            aNameSpace = lstrParts(lX) & "." & aNameSpace
                    End Select
                    lnCount += 1
                Next
            Catch ex As Exception
                CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
            End Try
        End Sub

        Private Function CheckTypes(ByVal aDataType As TypeCode, ByVal aDataTypes() As TypeCode) As Boolean
            Try
                ' A missing or empty filter accepts every type code; otherwise the code must
                ' appear in the list.
                If IsNothing(aDataTypes) OrElse aDataTypes.Length = 0 Then Return True
                Return Not Array.IndexOf(aDataTypes, aDataType) = -1
            Catch ex As Exception
                CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
            End Try
            Return False
        End Function

        Public Shared Function AssemblyResolve(ByVal astrSearchPaths() As String, ByVal astrAssemblyString As String, ByVal abIgnoreResources As Boolean) As [Assembly]
            ' An already loaded assembly wins when its full display name matches exactly, and the
            ' disk is not touched.
            Dim aloAssemblies As [Assembly]() = AppDomain.CurrentDomain.GetAssemblies()

            For Each lAssembly As [Assembly] In aloAssemblies
                If (astrAssemblyString = lAssembly.FullName) Then
                    Return lAssembly
                End If
            Next

            ' Reduces the request to the name before the first comma, minus a .dll ending. An
            ' empty result, such as a .resources request when abIgnoreResources is set, stops the
            ' search.
            Dim lstrFileName As String = GetAssemblyString(astrAssemblyString, abIgnoreResources, False)

            If (lstrFileName = [String].Empty) Then
                Return Nothing
            End If

            ' Paths are tried in order and the first fitting file is loaded. GetAssemblyName reads
            ' the file's identity without loading it. A file is accepted on an exact full-name
            ' match or on a simple-name match alone, so a file with the same name but another
            ' version or key is also taken.
            For X As Integer = 0 To astrSearchPaths.Length - 1
                Dim lstrAssemblyFileName As String = Path.Combine(astrSearchPaths(X), lstrFileName) & ".dll"

                If (File.Exists(lstrAssemblyFileName)) Then
                    Dim lAssemblyName As AssemblyName = AssemblyName.GetAssemblyName(lstrAssemblyFileName)
                    If (lAssemblyName.FullName = astrAssemblyString OrElse lAssemblyName.Name = lstrFileName) Then
                        Return [Assembly].LoadFrom(lstrAssemblyFileName)
                    End If
                End If
            Next X

            Return Nothing
        End Function

        Public Shared Function AssemblyResolve(ByVal astrAppPath As String, ByVal astrAssemblyString As String, ByVal abIgnoreResources As Boolean) As [Assembly]
            ' Searches the application folder first, then its XMLData subfolder.
            Dim laryPaths() As String = {astrAppPath, Path.Combine(astrAppPath, "XMLData")}
            Return AssemblyResolve(laryPaths, astrAssemblyString, abIgnoreResources)
        End Function

        Public Shared Function AssemblyResolve(ByVal astrAppPath As String, ByVal astrAssemblyString As String) As [Assembly]
            ' Resource assemblies are not skipped in this overload.
            Return AssemblyResolve(astrAppPath, astrAssemblyString, False)
        End Function

        ''' <summary>
        ''' For "Foo.dll, Version=..., Culture=..., PublicKeyToken=..." the name field becomes
        ''' "Foo". With abFullName and exactly four comma fields, the fields are rejoined with
        ''' commas and keep their spacing, so the result is the input without ".dll". Otherwise only
        ''' "Foo" is returned.
        ''' </summary>
        Public Shared Function GetAssemblyString(ByVal astrAssemblyString As String, ByVal abIgnoreResources As Boolean, ByVal abFullName As Boolean) As String
            Dim larrAssemblyparts() As String = astrAssemblyString.Split(New Char() {","c})
            If (larrAssemblyparts.Length < 1) Then
                Return [String].Empty
            End If

            ' The .resources test looks at the untrimmed first field before the .dll ending is
            ' removed.
            If (abIgnoreResources AndAlso Path.GetExtension(larrAssemblyparts(0)) = ".resources") Then
                Return [String].Empty
            End If

            ' Only a trailing .dll is removed, ignoring case; any other extension stays part of
            ' the name.
            If (larrAssemblyparts(0).EndsWith(".dll", StringComparison.OrdinalIgnoreCase)) Then
                larrAssemblyparts(0) = larrAssemblyparts(0).Substring(0, larrAssemblyparts(0).Length - 4)
            End If

            If (larrAssemblyparts.Length = 4) Then
                ' Works on a copy, so clearing matched keywords leaves the shared ASSEMBLYKEYS
                ' intact; each keyword can match only one field.
                Dim larrKeyWords As String() = ASSEMBLYKEYS.Clone()

                Dim lnMatchCount As Integer = 0

                For I As Integer = 1 To larrAssemblyparts.Length - 1
                    Dim lstrPart As [String] = larrAssemblyparts(I).Trim()

                    For K As Integer = 0 To larrKeyWords.Length - 1
                        Dim lstrWord As String = larrKeyWords(K)
                        If (lstrWord <> Nothing AndAlso lstrPart.StartsWith(lstrWord)) Then
                            Array.Clear(larrKeyWords, K, 1)
                            lstrPart = [String].Empty
                            lnMatchCount += 1
                            Exit For
                        End If

                    Next K

                Next I

                ' Without abFullName, or with a field count other than four, only the simple name
                ' is returned.
                If (abFullName) Then
                    Return [String].Join(",", larrAssemblyparts)
                End If
            End If

            Return larrAssemblyparts(0)
        End Function

        Public Shared Function GetAssemblyString(ByVal astrAssemblyString As String, ByVal abFullName As Boolean) As String
            Return GetAssemblyString(astrAssemblyString, False, abFullName)
        End Function

        Public Function GetAssemblyString(ByVal astrAssemblyString As String) As String
            ' Asks for the full name, so a four-field request comes back whole and anything else
            ' as its simple name. An empty result is traced as invalid but still returned.
            Dim lstrAssemblyName = GetAssemblyString(astrAssemblyString, True)
            If lstrAssemblyName = [String].Empty Then
                CTraceLog.TraceErrorCC(m_EventLog, "Invalid Assemblystring: {0}", astrAssemblyString)
            End If
            Return lstrAssemblyName
        End Function

        Public Function LoadAssembly(ByVal astrFilename As String) As [Assembly]
            Dim lobjAssembly As [Assembly] = Nothing
            Try
                ' Assembly.Load takes an assembly name resolved by the runtime's normal probing,
                ' not a file path; on failure the error is traced and Nothing is returned.
                lobjAssembly = [Assembly].Load(astrFilename)
            Catch ex As Exception
                CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
            End Try
            Return lobjAssembly
        End Function

        Public Function GetMethodeReturnType(ByVal aobjAssembly As [Assembly], ByVal astrFunctionName As String, ByRef aType As TypeCode) As Boolean
            Dim lstrFunctionName As String = ""
            Dim lstrClass As String = ""
            Dim lstrNameSpace As String = ""

            ' An empty class or namespace part means that filter is skipped below.
            SplitString(astrFunctionName, lstrFunctionName, lstrClass, lstrNameSpace)

            Try
                ' Types are scanned in the assembly's order, and the first public static method
                ' with the wanted name decides the result; overloads are not told apart here.
                For Each lType As Type In aobjAssembly.GetTypes()
                    Dim lmiMembers As MethodInfo() = lType.GetMethods(BindingFlags.Public Or BindingFlags.Static)

                    For Each lmiMethod As MethodInfo In lmiMembers
                        'exam if it is the right member

                        If lstrNameSpace <> "" Then
                            ' All methods of lType share the same ReflectedType, so a namespace or
                            ' class mismatch on the first method leaves the whole type through
                            ' Exit For. The requested namespace only has to match the end of the
                            ' actual one.
                            If Not ExamineString(lmiMethod.ReflectedType.Namespace, lstrNameSpace) Then Exit For
                        End If
                        If lstrClass <> "" Then
                            If lmiMethod.ReflectedType.Name <> lstrClass Then Exit For
                        End If
                        If Not lmiMethod.Name.Equals(lstrFunctionName) Then Continue For

                        ' Void maps to TypeCode.Empty; a class return type yields TypeCode.Object
                        ' from GetTypeCode.
                        If lmiMethod.ReturnType.Name.CompareTo("Void") = 0 Then
                            aType = TypeCode.Empty
                        Else
                            aType = Type.GetTypeCode(lmiMethod.ReturnType)
                        End If
                        Return True

                    Next

                Next
            Catch ex As Exception
                CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
            End Try
            ' Reached when no method matches or GetTypes fails; aType is left as the caller passed
            ' it.
            Return False
        End Function

        Public Function GetInvokeMethode(ByVal aobjAssembly As [Assembly], ByVal astrFunctionName As String, ByVal aobjParameters() As Object, ByVal aDataTypes() As TypeCode) As MethodInfo
            Dim lFct As MethodInfo = Nothing
            Dim lbExactFound As Boolean = False

            Dim lstrFunctionName As String = ""
            Dim lstrClass As String = ""
            Dim lstrNameSpace As String = ""

            Dim lnParamCount As Integer = 0
            ' The count includes Nothing entries, so it must equal the method's declared parameter
            ' count exactly.
            If Not aobjParameters Is Nothing Then lnParamCount = aobjParameters.Length

            SplitString(astrFunctionName, lstrFunctionName, lstrClass, lstrNameSpace)

            Try
                For Each lType As Type In aobjAssembly.GetTypes()
                    ' Candidates are collected per type, so a fitting method in an earlier type is
                    ' returned before later types are scanned.
                    Dim llstMethods As ArrayList = Nothing
                    Dim lmiMembers As MethodInfo() = lType.GetMethods(BindingFlags.Public Or BindingFlags.Static)

                    For Each lmiMethod As MethodInfo In lmiMembers
                        'exam if it is the right member

                        If lstrNameSpace <> "" Then
                            If Not ExamineString(lmiMethod.ReflectedType.Namespace, lstrNameSpace) Then Exit For
                        End If
                        If lstrClass <> "" Then
                            If lmiMethod.ReflectedType.Name <> lstrClass Then Exit For
                        End If
                        If Not lmiMethod.Name.Equals(lstrFunctionName) Then Continue For


                        If lmiMethod.GetParameters.Length <> lnParamCount Then Continue For


                        Dim lTypeCode As TypeCode
                        If lmiMethod.ReturnType.Name.CompareTo("Void") = 0 Then
                            lTypeCode = TypeCode.Empty
                        Else
                            lTypeCode = Type.GetTypeCode(lmiMethod.ReturnType)
                        End If
                        If CheckTypes(lTypeCode, aDataTypes) Then
                            If llstMethods Is Nothing Then llstMethods = New ArrayList
                            llstMethods.Add(lmiMethod)
                            ' Set once any method passes the name, count and return-type filters,
                            ' even if its argument types later fail. The not-found trace below is
                            ' therefore written only when no candidate existed.
                            lbExactFound = True
                        End If
                    Next

                    'got a list of methods with the same name and parameter count
                    If Not llstMethods Is Nothing Then
                        For Each lMethod As MethodInfo In llstMethods
                            'check if it is the function with the correct parameters
                            Dim lnArgIndex As Integer = 0
                            Dim lbMismatch As Boolean = False
                            Dim laryParams As ParameterInfo() = lMethod.GetParameters()
                            ' A parameterless candidate is returned without touching
                            ' aobjParameters, which may be Nothing here because the count is then
                            ' zero.
                            If laryParams.Length = 0 Then Return lMethod
                            For Each lParam As ParameterInfo In laryParams
                                ' A Nothing argument fits any parameter. A non-Nothing one must be
                                ' assignable to the parameter type; for example, a String fits an
                                ' Object parameter but not an Integer one. Each mismatch is
                                ' traced, and the next candidate is tried.
                                If Not aobjParameters(lnArgIndex) Is Nothing AndAlso Not lParam.ParameterType.IsAssignableFrom(aobjParameters(lnArgIndex).GetType) Then
                                    CTraceLog.TraceErrorCC(m_EventLog, "incompatible type in function {0} with parameter {1}", astrFunctionName, lnArgIndex)
                                    lbMismatch = True
                                End If
                                lnArgIndex += 1
                            Next
                            If Not lbMismatch Then Return lMethod
                        Next
                    End If
                Next

            Catch ex As Exception
                CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
            End Try

            If Not lbExactFound Then CTraceLog.TraceErrorCC(m_EventLog, "function {0} not found or wrong number of parameters", astrFunctionName)

            Return Nothing
        End Function

        Public Function InvokeFunction(ByVal aMethod2invoke As MethodInfo, ByVal aobjParameters() As Object, ByRef aobjRes As Object) As Boolean
            Try
                Dim lnParamCount As Integer = 0
                ' Only non-Nothing entries are counted. If there are none and the method takes no
                ' parameters, Nothing is passed as the argument array.
                If Not aobjParameters Is Nothing Then
                    For lnIndex As Integer = 0 To aobjParameters.Length - 1
                        If Not aobjParameters(lnIndex) Is Nothing Then
                            lnParamCount += 1
                        End If
                    Next
                End If

                ' Invoke ignores its target argument for static methods, which are the kind
                ' GetInvokeMethode returns. For a void method, aobjRes becomes Nothing.
                If lnParamCount > 0 OrElse aMethod2invoke.GetParameters.Length > 0 Then
                    aobjRes = aMethod2invoke.Invoke(aMethod2invoke, aobjParameters)
                Else
                    aobjRes = aMethod2invoke.Invoke(aMethod2invoke, Nothing)
                End If
                Return True

            Catch ex As Exception
                ' Invoke wraps an exception thrown by the called method in
                ' TargetInvocationException. The inner exception holds the method's own error; an
                ' error of Invoke itself has none and is traced as it is.
                ' aobjRes is left unchanged on failure.
                CTraceLog.TraceErrorExceptionCC(m_EventLog, If(ex.InnerException, ex))
            End Try
            Return False
        End Function

    End Class

End Namespace

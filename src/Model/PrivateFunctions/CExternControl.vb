' Loads a private function from an assembly by module and function name, runs it with the given
' arguments and environment, and returns its result as an external GUI control. Results that are
' not object values, cannot be read, or do not implement IExternGUIControl yield Nothing rather
' than an error.
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions

Namespace Model.PrivateFunctions

  Public Class CExternControl

    Public Shared Function CreateControl(astrModuleName As String, _
                                         astrFuncName As String, _
                                         astrAppPath As String, _
                                         aFuncArguments As IFunctionArgument(), _
                                         aEnvironment As IAppEnvironment) As IExternGUIControl

      Dim PF As CPrivateFunction = CPrivateFunction.CreateFromAssembly(astrModuleName, astrFuncName, _
                                                                       astrAppPath)
      Dim Result As CProcessValue = PF.Execute(aFuncArguments, aEnvironment)
      ' Now convert values into seperate properties, soft checking data types
      If Result.DataType <> TypeCode.Object Then Return Nothing

      Dim Value As Object = Nothing
      If Not (Result.GetValue(Value)) Then
        Return Nothing
      Else
        If TypeOf (Value) Is IExternGUIControl Then
          Return DirectCast(Value, IExternGUIControl)
        End If
      End If
      Return Nothing
    End Function

  End Class

End Namespace

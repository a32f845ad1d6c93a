Imports MIDETRA.DTM.GUI.Controls

''' <summary>
''' Starts the example: three parameters bound to their controls by CParameterControlHost, and a
''' LabelExtended whose text is too long for it.
''' </summary>
Public Class Program

    ''' <summary>
    ''' The example's parameters: a numeric value with a unit and a range, a list and an action.
    ''' </summary>
    Public Shared Function CreateParameters() As List(Of IGroupItemBinding)
        ' The initial "25" is also the stored value, so Temperature starts Ok. The single range
        ' 0..100 rejects values such as "150". SetValue does not use DefaultValue.
        Dim lTemperature As New CExampleParameter("Temperature", "25") With {
            .UiLabel = "Temperature", .Unit = "°C", .IsNumeric = True, .DefaultValue = "20",
            .Help = "Set point of the heater", .Style = ParameterStyle.Value}
        lTemperature.RangeMinValues.Add("0")
        lTemperature.RangeMaxValues.Add("100")
        ' Only "Auto", "Manual" and "Off", with exact case, pass ValidateValue.
        Dim lMode As New CExampleParameter("Mode", "Auto") With {
            .UiLabel = "Mode", .Style = ParameterStyle.List, .DefaultValue = "Auto",
            .ValueList = New List(Of String) From {"Auto", "Manual", "Off"}}
        ' An empty value with no list, range or length limit, so any text passes ValidateValue.
        Dim lReset As New CExampleParameter("Reset", "") With {
            .UiLabel = "Reset", .Style = ParameterStyle.Display, .IsAction = True, .IsExecutable = True}
        Return New List(Of IGroupItemBinding) From {lTemperature, lMode, lReset}
    End Function

    <STAThread()> _
    Public Shared Sub Main()
        ' Assemblies that the runtime cannot load are handed to CRemoteLoader.AssemblyResolve
        ' together with the startup folder.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, _
            Function(sender, e) CRemoteLoader.AssemblyResolve(Application.StartupPath, e.Name)
        Application.EnableVisualStyles()

        Dim lForm As New Form With {.Text = "MIDETRA.DTM example", .ClientSize = New Size(400, 150)}
        Dim lTop As Integer = 4
        ' The ids must equal the parameter names from CreateParameters. Rows sit 30 pixels apart
        ' at 4, 34 and 64, so lTop ends at 94 and the label is placed at 102.
        For Each lId As String In New String() {"Temperature", "Mode", "Reset"}
            lForm.Controls.Add(New ParameterEditControl(lId) With {.Location = New Point(4, lTop)})
            lTop += 30
        Next
        Dim lLabel As New LabelExtended With {.AutoSize = False, .Location = New Point(8, lTop + 8), .Size = New Size(200, 20),
            .Text = "This note is far too long to fit into the width of its label"}
        AddHandler lLabel.TrimmingChanged, Sub(s, e) Console.WriteLine("LabelExtended trimming: " & lLabel.IsTrimmming.ToString())
        lForm.Controls.Add(lLabel)

        Dim lComponents As New CComponents
        Dim lOriginator As New CExampleOriginator
        Dim lHost As New CParameterControlHost(lOriginator, lComponents.GetStatusImageList(), lComponents.GetSourceImageList(), Nothing)
        ' Set before Init so that EditParameterValue can refresh the host's controls after each
        ' edit.
        lOriginator.Host = lHost
        lHost.Init(CreateParameters(), lForm)
        lHost.CommunicationSet = True
        Console.WriteLine("Bound: " & String.Join(",", lHost.GetBoundParameterControlIds().ToArray()))

        ' Run blocks until the form closes; only then is the host closed.
        Application.Run(lForm)
        lHost.Close()
    End Sub

End Class

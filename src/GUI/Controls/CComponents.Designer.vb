Option Strict Off
Option Explicit On

Imports MIDETRA.DTM.Model

Namespace GUI.Controls
Public Class CComponents
    Inherits System.ComponentModel.Component

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents ImageListStatusBar As System.Windows.Forms.ImageList
    Public WithEvents ImageListToolBar As System.Windows.Forms.ImageList
    Public WithEvents ImageGUIControls As System.Windows.Forms.ImageList
    Public WithEvents ImageListStatusBarSG11 As System.Windows.Forms.ImageList
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(CComponents))
        Me.ImageListStatusBar = New System.Windows.Forms.ImageList(Me.components)
        Me.ImageListToolBar = New System.Windows.Forms.ImageList(Me.components)
        Me.ImageGUIControls = New System.Windows.Forms.ImageList(Me.components)
        Me.ImageListStatusBarSG11 = New System.Windows.Forms.ImageList(Me.components)
        '
        'ImageListStatusBar
        '
        Me.ImageListStatusBar.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageListStatusBar.ImageStream = CType(resources.GetObject("ImageListStatusBar.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListStatusBar.TransparentColor = System.Drawing.Color.Transparent
        '
        'ImageListToolBar
        '
        Me.ImageListToolBar.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageListToolBar.ImageStream = CType(resources.GetObject("ImageListToolBar.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListToolBar.TransparentColor = System.Drawing.Color.Transparent
        '
        'ImageGUIControls
        '
        Me.ImageGUIControls.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageGUIControls.ImageStream = CType(resources.GetObject("ImageGUIControls.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageGUIControls.TransparentColor = System.Drawing.Color.Transparent
        '
        'ImageListStatusBarSG11
        '
        Me.ImageListStatusBarSG11.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageListStatusBarSG11.ImageStream = CType(resources.GetObject("ImageListStatusBarSG11.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListStatusBarSG11.TransparentColor = System.Drawing.Color.Transparent

    End Sub

    Public Function GetTreeNodeImage(ByVal aTreeNodeImage As MIDETRA.DTM.Model.DataBinding.GroupTreeNodeStates) As Drawing.Image
        Select Case aTreeNodeImage
            Case DataBinding.GroupTreeNodeStates.NoGroup
                Return Me.ImageGUIControls.Images.Item(0)
            Case DataBinding.GroupTreeNodeStates.BatchGroupOpened
                Return Me.ImageGUIControls.Images.Item(21)
            Case DataBinding.GroupTreeNodeStates.DateGroupOpened
                Return Me.ImageGUIControls.Images.Item(21)
            Case DataBinding.GroupTreeNodeStates.EventGroupOpened
                Return Me.ImageGUIControls.Images.Item(21)
            Case DataBinding.GroupTreeNodeStates.BatchGroupClosed
                Return Me.ImageGUIControls.Images.Item(21)
            Case DataBinding.GroupTreeNodeStates.BatchGroupError
                Return Me.ImageGUIControls.Images.Item(23)
            Case DataBinding.GroupTreeNodeStates.DateGroupError
                Return Me.ImageGUIControls.Images.Item(23)
            Case DataBinding.GroupTreeNodeStates.BatchGroupWarning
                Return Me.ImageGUIControls.Images.Item(24)
            Case DataBinding.GroupTreeNodeStates.DateGroupWarning
                Return Me.ImageGUIControls.Images.Item(24)
            Case DataBinding.GroupTreeNodeStates.DateGroupClosed
                Return Me.ImageGUIControls.Images.Item(21)
            Case DataBinding.GroupTreeNodeStates.EventGroupClosed
                Return Me.ImageGUIControls.Images.Item(21)
            Case DataBinding.GroupTreeNodeStates.EventGroupError
                Return Me.ImageGUIControls.Images.Item(23)
            Case DataBinding.GroupTreeNodeStates.ClosedEventGroupError
                Return Me.ImageGUIControls.Images.Item(23)
            Case DataBinding.GroupTreeNodeStates.EventGroupWarning
                Return Me.ImageGUIControls.Images.Item(24)
            Case DataBinding.GroupTreeNodeStates.ClosedEventGroupWarning
                Return Me.ImageGUIControls.Images.Item(24)
            Case DataBinding.GroupTreeNodeStates.EventGroupNoWarningNoError
                Return Me.ImageGUIControls.Images.Item(22)
            Case DataBinding.GroupTreeNodeStates.ClosedEventGroupNoError
                Return Me.ImageGUIControls.Images.Item(22)
            Case DataBinding.GroupTreeNodeStates.BatchGroupNoWarningNoError
                Return Me.ImageGUIControls.Images.Item(25)
            Case DataBinding.GroupTreeNodeStates.DateGroupNoWarningNoError
                Return Me.ImageGUIControls.Images.Item(25)
            Case DataBinding.GroupTreeNodeStates.BatchGroupNoWarningNoErrorSelected
                Return Me.ImageGUIControls.Images.Item(26)
            Case DataBinding.GroupTreeNodeStates.DateGroupNoWarningNoErrorSelected
                Return Me.ImageGUIControls.Images.Item(26)
            Case Else
                Return Me.ImageGUIControls.Images.Item(0)
        End Select
    End Function

    Public Function GetStatusImage(ByVal aStatusIndex As MIDETRA.DTM.Model.DataBinding.ParameterState) As Drawing.Image
        Select Case aStatusIndex
            Case DataBinding.ParameterState.Unknown
                Return Me.ImageGUIControls.Images.Item(0)
            Case DataBinding.ParameterState.Valid
                Return Me.ImageGUIControls.Images.Item(11)
            Case DataBinding.ParameterState.Failed
                Return Me.ImageGUIControls.Images.Item(12)
            Case DataBinding.ParameterState.Inconsistent
                Return Me.ImageGUIControls.Images.Item(6)
            Case DataBinding.ParameterState.NotApplicable
                Return Me.ImageGUIControls.Images.Item(27)
            Case Else
                Return Me.ImageGUIControls.Images.Item(0)
        End Select
    End Function

    Public Function ReplaceStatusImage(ByVal aStatusIndex As MIDETRA.DTM.Model.DataBinding.ParameterState, ByVal aImage As Drawing.Image) As Boolean
        Select Case aStatusIndex
            Case DataBinding.ParameterState.Unknown
                Me.ImageGUIControls.Images.Item(0) = aImage
                Return True
            Case DataBinding.ParameterState.Valid
                Me.ImageGUIControls.Images.Item(11) = aImage
                Return True
            Case DataBinding.ParameterState.Failed
                Me.ImageGUIControls.Images.Item(12) = aImage
                Return True
            Case DataBinding.ParameterState.Inconsistent
                Me.ImageGUIControls.Images.Item(6) = aImage
                Return True
            Case DataBinding.ParameterState.NotApplicable
                Me.ImageGUIControls.Images.Item(27) = aImage
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function GetStatusImageList() As Dictionary(Of MIDETRA.DTM.Model.DataBinding.ParameterState, Drawing.Image)
        Dim lResult As New Dictionary(Of Model.DataBinding.ParameterState, System.Drawing.Image)

        Dim lState As MIDETRA.DTM.Model.DataBinding.ParameterState
        For Each lState In [Enum].GetValues(GetType(MIDETRA.DTM.Model.DataBinding.ParameterState))
            lResult.Add(lState, GetStatusImage(lState))
        Next

        Return lResult
    End Function

    Public Function GetSourceImage(ByVal aStatusIndex As MIDETRA.DTM.Model.DataBinding.ParameterSource) As Drawing.Image
        Select Case aStatusIndex
            Case DataBinding.ParameterSource.NotApplicable
                Return Me.ImageGUIControls.Images.Item(0)
            Case DataBinding.ParameterSource.User
                Return Me.ImageGUIControls.Images.Item(7)
            Case DataBinding.ParameterSource.Proposal
                Return Me.ImageGUIControls.Images.Item(8)
            Case Else
                Return Me.ImageGUIControls.Images.Item(0)
        End Select
    End Function

    ''' <summary>
    '''   Replaces a ressource used to represent a source image. 
    ''' </summary>
    Public Function ReplaceSourceImage(ByVal aStatusIndex As MIDETRA.DTM.Model.DataBinding.ParameterSource, ByVal aImage As Drawing.Image) As Boolean
        Select Case aStatusIndex
            Case DataBinding.ParameterSource.NotApplicable
                Me.ImageGUIControls.Images.Item(0) = aImage
                Return True
            Case DataBinding.ParameterSource.User
                Me.ImageGUIControls.Images.Item(7) = aImage
                Return True
            Case DataBinding.ParameterSource.Proposal
                Me.ImageGUIControls.Images.Item(8) = aImage
                Return True
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    '''   Creates a dictionary of source/image piars. 
    ''' </summary>
    Public Function GetSourceImageList() As Dictionary(Of MIDETRA.DTM.Model.DataBinding.ParameterSource, Drawing.Image)
        Dim lResult As New Dictionary(Of MIDETRA.DTM.Model.DataBinding.ParameterSource, Drawing.Image)

        Dim lSource As MIDETRA.DTM.Model.DataBinding.ParameterSource
        For Each lSource In [Enum].GetValues(GetType(MIDETRA.DTM.Model.DataBinding.ParameterSource))
            lResult.Add(lSource, GetSourceImage(lSource))
        Next

        Return lResult
    End Function
End Class
End Namespace

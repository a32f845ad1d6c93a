' Paints a label through ShowLabelStringTrimming, falling back to the base label painting only
' when that call reports no trimming, and raises TrimmingChanged whenever the reported state
' differs from the last paint.
Imports MIDETRA.DTM.GUI.[Interface].CGUITrimming

Namespace GUI.Controls
Public Class LabelExtended

    Private m_IsTrimmming As Boolean

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Event TrimmingChanged As EventHandler

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim lRequiredSize As SizeF = ReqiuredMeasuredSize(e.Graphics, Me)

        Dim lIsTrimming As Boolean = ShowLabelStringTrimming(e, Me, lRequiredSize)

        If Not lIsTrimming Then
            MyBase.OnPaint(e)
        End If

        SetIsTrimmming() = lIsTrimming
    End Sub

    ReadOnly Property IsTrimmming() As Boolean
        Get
            Return Me.m_IsTrimmming
        End Get
    End Property

    Private WriteOnly Property SetIsTrimmming() As Boolean


        Set(ByVal Value As Boolean)
            ' Comparing first means repeated paints with the same state raise no event.
            If Me.m_IsTrimmming <> Value Then
                Me.m_IsTrimmming = Value
                RaiseEvent TrimmingChanged(Me, New EventArgs) ' Neuen Wert ausliefern
            End If

        End Set
    End Property

End Class
End Namespace

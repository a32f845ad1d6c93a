' Stand-in for ICS.Libraries.ProcessModel, another maker's library that no registry serves:
' only the members this library calls.

Namespace ICS.Libraries.ProcessModel

    ''' <summary>
    ''' A value handed back by a process step, with the type code of what it holds.
    ''' </summary>
    Public Class CProcessValue

        Public Shared ReadOnly Empty As New CProcessValue(Nothing)

        Private m_Value As Object

        Public Sub New(ByVal aValue As Object)
            m_Value = aValue
        End Sub

        ''' <summary>
        ''' TypeCode.Empty when no value is held.
        ''' </summary>
        Public ReadOnly Property DataType() As TypeCode
            Get
                Return Type.GetTypeCode(If(m_Value Is Nothing, Nothing, m_Value.GetType()))
            End Get
        End Property

        ''' <summary>
        ''' Gives the held value; False when none is held.
        ''' </summary>
        Public Function GetValue(ByRef aValue As Object) As Boolean
            If m_Value Is Nothing Then Return False
            aValue = m_Value
            Return True
        End Function

    End Class

End Namespace

Namespace GUI.Interface
''' <summary>
''' Provides Strings of Eventtext, Hints or Notes.
''' </summary>
Public Class CGUIMessages
    Private Const cErrEvaluateEntry As String = "Error evaluating entry of XML Configuration (DTMCommon): table={0}, key={1}"
    Private Const cWarnKeyNotFound As String = "Warning key not supported in XML Configuration (DTMCommon): table={0}, key={1}"


    ''' <summary>
    ''' The array order must match the Keys enum, because each Keys value is used directly as the
    ''' index.
    ''' </summary>
    Private Shared m_Message() As String = {cErrEvaluateEntry, cWarnKeyNotFound}

    ''' <summary>
    ''' Definitions of Keys for accessing the messages.
    ''' </summary>
    Public Enum Keys As Integer
        ErrEvaluateEntry = 0
        WarnKeyNotFound
    End Enum

    ''' <summary>
    ''' This replaces the text for every caller, since the array is shared. Replacement texts should
    ''' keep {0} for the table and {1} for the key.
    ''' </summary>
    Public Shared Sub SetLanguageText(ByVal aKey As Keys, ByVal aText As String)
        m_Message(aKey) = aText
    End Sub

    ''' <summary>
    ''' String of eventtext, hints ot notes accessible via Key.
    ''' </summary>
    ''' <param name="key">needs a direct acces value</param>
    ''' <value>Access Selection by key</value>
    ''' <returns>String</returns>
    Public Shared ReadOnly Property Item(ByVal key As Keys) As String
        Get
            Return m_Message(key)
        End Get
    End Property

End Class
End Namespace

Namespace Model.PrivateFunctions

    '''<summary>
    ''' Class to format labels.   
    ''' </summary>
    Public Class CLabelFormatter
        ''' <summary>
        ''' This default has no {2}, so the help ID never appears until another format is set. For
        ''' example, "{0} [{1}]" without {1} gives "{0}".
        ''' </summary>
        Private Const DEFAULT_LABEL_FORMAT As String = "{0} [{1}]"

        Private m_Format As String = String.Empty
        Private m_FormatWithoutLabel As String = String.Empty
        Private m_FormatWithoutShortName As String = String.Empty
        Private m_FormatWithoutHelpID As String = String.Empty
        Private m_FormatLabelOnly As String = String.Empty
        Private m_FormatShortNameOnly As String = String.Empty

        ''' <summary>
        ''' Removes a format component from a format string. The method also removes 
        ''' the characters around the component up to the next white space, and the white space 
        ''' left of it (or right of it, if the component stands at the start). 
        ''' </summary>
        ''' <remarks>The method can be used to show label only, short name only, help id only or combinations.</remarks>
        Private Function TrimFormatComponent(ByVal aFormat As String, ByVal aFormatIndex As Integer) As String
            ' BuildLabel always passes label, short name and help ID as 0, 1 and 2.
            Dim strFormStr As String = "{" & aFormatIndex.ToString()

            Dim first As Integer = aFormat.IndexOf(strFormStr, StringComparison.Ordinal)
            If first < 0 Then Return aFormat
            Dim last As Integer = aFormat.IndexOf("}"c, first + strFormStr.Length)
            ' IndexOf gives -1 when no closing brace follows, so the format is returned unchanged.
            If last < first Then Return aFormat

            ' Widen to the whole non-space token so brackets around the placeholder go with it.
            While first > 0
                If Char.IsWhiteSpace(aFormat(first - 1)) Then
                    Exit While
                Else
                    first -= 1
                End If
            End While
            While last < aFormat.Length - 1
                If Char.IsWhiteSpace(aFormat(last + 1)) Then
                    Exit While
                Else
                    last += 1
                End If
            End While
            ' Drop spaces on one side only: left if the token is not at the start, else right. For
            ' example, "{0} [{1}]" gives "{0}" for index 1 and "[{1}]" for index 0.
            If first > 0 Then
                While first > 0
                    If Not Char.IsWhiteSpace(aFormat(first - 1)) Then
                        Exit While
                    Else
                        first -= 1
                    End If
                End While
            ElseIf last < aFormat.Length - 1 Then
                While last < aFormat.Length - 1
                    If Not Char.IsWhiteSpace(aFormat(last + 1)) Then
                        Exit While
                    Else
                        last += 1
                    End If
                End While
            End If


            Return aFormat.Substring(0, first) & aFormat.Substring(last + 1)
        End Function

        '''<summary>
        ''' Sets the display format for formating labels.  
        ''' </summary>
        ''' <param name="aLabelFormat">The display format for formating labels</param>
        Public Function SetFormatString(ByVal aLabelFormat As String) As Boolean
            If String.IsNullOrEmpty(aLabelFormat) Then Return False

            Dim indexLbl As Integer = aLabelFormat.IndexOf("{"c)
            ' A format without "{" followed by "}" returns False and keeps the previous formats.
            If indexLbl >= 0 AndAlso aLabelFormat.IndexOf("}"c, indexLbl + 1) > 0 Then
                m_Format = aLabelFormat
                m_FormatWithoutLabel = TrimFormatComponent(aLabelFormat, 0)
                m_FormatWithoutShortName = TrimFormatComponent(aLabelFormat, 1)
                m_FormatWithoutHelpID = TrimFormatComponent(aLabelFormat, 2)
                ' Derived from the format without the help ID, so it has no {2} either.
                m_FormatLabelOnly = TrimFormatComponent(m_FormatWithoutHelpID, 1)
                m_FormatShortNameOnly = TrimFormatComponent(m_FormatWithoutHelpID, 0)

                Return True
            End If

            Return False
        End Function


        Public Sub New()
            SetFormatString(DEFAULT_LABEL_FORMAT)
        End Sub

        '''<summary>
        ''' Builds a label if a label string is given. 
        ''' </summary>
        ''' <param name="aLabelStr">The lable string. </param>
        ''' <param name="aHelpID">The help id. </param>
        ''' <remarks>If all parameters are empty, the label would be empty too</remarks>
        Public Function BuildLabel(ByVal aLabelStr As String, ByVal aHelpID As String) As String

            ' An empty label gives an empty result even when a help ID is given.
            If String.IsNullOrEmpty(aLabelStr) Then Return String.Empty

            If String.IsNullOrEmpty(aHelpID) Then
                Return String.Format(m_FormatLabelOnly, aLabelStr, String.Empty, String.Empty)
            End If


            Return String.Format(m_FormatWithoutShortName, aLabelStr, String.Empty, aHelpID)
        End Function

        '''<summary>
        ''' Builds a label from label string, short name and help id.  
        ''' </summary>
        ''' <param name="aLabelStr">The lable string. </param>
        ''' <param name="aHelpID">The help id. </param>
        ''' <remarks>If all parameters are empty, the label would be empty too</remarks>
        Public Function BuildLabel(ByVal aLabelStr As String, ByVal aShortNameStr As String, ByVal aHelpID As String) As String
            ' Delegating means an empty label also gives an empty result here, whatever the help
            ' ID.
            If String.IsNullOrEmpty(aShortNameStr) Then Return BuildLabel(aLabelStr, aHelpID)

            If String.IsNullOrEmpty(aLabelStr) Then
                If String.IsNullOrEmpty(aHelpID) Then
                    Return String.Format(m_FormatShortNameOnly, String.Empty, aShortNameStr, String.Empty)
                End If

                Return String.Format(m_FormatWithoutLabel, String.Empty, aShortNameStr, aHelpID)
            End If

            If String.IsNullOrEmpty(aHelpID) Then
                Return String.Format(m_FormatWithoutHelpID, aLabelStr, aShortNameStr, String.Empty)
            End If


            Return String.Format(m_Format, aLabelStr, aShortNameStr, aHelpID)

        End Function

    End Class

End Namespace

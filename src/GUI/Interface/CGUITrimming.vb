' Paints a Label's text on one line with an ellipsis when it does not fit, optionally beside the
' label's image, and puts the full text into a ToolTip in that case. A StringFormat is built from
' the control's TextAlign and the text is measured at unlimited width. ShowStringTrimming then
' compares that width with the space left after the image to decide whether to draw at all. The
' public overloads either measure during the paint or accept a size measured earlier with
' ReqiuredMeasuredSize. ShowStringTrimming disposes the StringFormat it is given, so each paint
' creates a fresh one.
Namespace GUI.Interface
Public Class CGUITrimming
    ''' <summary>
    ''' Berechnen der Schriftgröße, die zur Darstellung des gesamten Textes mit einer bestimmten Schriftart und einem bestimmten Stringformat benötigt wird.
    ''' </summary>
    ''' <param name="aGraphics">Grafikobjekt des geometrischen Raumes</param>
    ''' <param name="aText">Die anzuzeigende Zeichenkette.</param>
    ''' <param name="aTextFont">Schriftart der anzuzeigenden Zeichenkette.</param>
    ''' <param name="aTextRect">Textdarstellungsbereich.</param>
    ''' <param name="aTextFormat">Darstellungsregeln des anzuzeigenden Textes.</param>
    ''' <returns>Größe nach der Messung</returns>
    Private Shared Function ReqiuredMeasuredSize(ByVal aGraphics As Graphics, ByVal aText As String, ByVal aTextFont As Font, ByVal aTextRect As Rectangle, ByVal aTextFormat As StringFormat) As SizeF
        ' Measuring from a point rather than into a rectangle sets no layout width, so the
        ' returned width is the full text width, which ShowStringTrimming compares with the
        ' available width.
        Dim origin As PointF
        origin = New PointF(aTextRect.X, aTextRect.Y)
        Return aGraphics.MeasureString(aText, aTextFont, origin, aTextFormat)
    End Function

    ''' <summary>
    ''' Draws only when the text needs trimming or an image is shown, and returns whether it drew.
    ''' For example, a measured width of 130 in a 100-wide area is drawn with an ellipsis and
    ''' returns True, while 80 with no image draws nothing and returns False. The image is placed
    ''' only if the rectangle is wider than it, and the text area then shrinks by the image width.
    ''' </summary>
    Private Shared Function ShowStringTrimming(ByVal e As PaintEventArgs, ByVal aText As String, ByVal aTextFont As Font, _
                                               ByVal aTextForeColor As Color, ByVal aTextBackColor As Color, ByVal aTextRect As Rectangle, _
                                               ByVal aTextFormat As StringFormat, ByVal aTextMeasuredSize As SizeF, ByVal aImage As Image, _
                                               ByVal aClearBeforeDraw As Boolean, Optional ByVal aImageAlignment As ContentAlignment = ContentAlignment.MiddleLeft) As Boolean

        Dim textForeColorBrush As SolidBrush
        Dim textOrigin As PointF
        Dim textRect As RectangleF
        Dim textRectSize As SizeF
        Dim imgOrigin As PointF
        Dim imgSize As SizeF
        Dim imageDraw As Boolean
        Dim lDrawn As Boolean

        ' Create a brush for the text foreground.
        textForeColorBrush = New SolidBrush(aTextForeColor)
        ' Determine the initial text origin point.
        textOrigin = New PointF(aTextRect.X, aTextRect.Y)
        textRectSize = New SizeF(aTextRect.Width, aTextRect.Height)
        textRect = New RectangleF(textOrigin, textRectSize)
        imgOrigin = New PointF(0, 0)
        '
        lDrawn = False
        imageDraw = False
        If Not aImage Is Nothing Then
            If aTextRect.Width > aImage.Width Then
                imgSize = New SizeF(aImage.Width, aImage.Height)
                textRectSize.Width = textRectSize.Width - imgSize.Width
                ' Centres the image vertically; for example, a 24-pixel-high rectangle and a
                ' 16-pixel image give Y = 4.
                imgOrigin.Y = (textRectSize.Height - imgSize.Height) / 2
                ' With MiddleRight the image sits right after the shortened text area, so width
                ' 100 and an image of 16 put it at X = 84. Every other alignment keeps the image
                ' at X = 0 and shifts the text right by the image width.
                If aImageAlignment = ContentAlignment.MiddleRight Then
                    imgOrigin.X = textRectSize.Width
                Else
                    textOrigin = New PointF(textRect.X + imgSize.Width, aTextRect.Y)
                End If
                ' ReCreate the TextRectsize References
                textRect = New RectangleF(textOrigin, textRectSize)
                imageDraw = True

            End If
        End If
        ' Draw the truncated String.
        If (aTextMeasuredSize.Width > textRectSize.Width) Or imageDraw Then
            ' It is wise to clear the graphics region before drawing to.
            If aClearBeforeDraw Then
                ' Clear fills the whole paint surface with the back color, so nothing painted
                ' earlier shows under the trimmed text.
                e.Graphics.Clear(aTextBackColor)
            End If
            e.Graphics.DrawString(aText, aTextFont, textForeColorBrush, textRect, aTextFormat)
            ' Draw the optional image
            If imageDraw Then
                e.Graphics.DrawImage(aImage, imgOrigin)
            End If
            lDrawn = True
        End If
        ' Release the graphics resources.
        textForeColorBrush.Dispose()
        textForeColorBrush = Nothing
        ' The caller's StringFormat is disposed here, so it must not be used after this call.
        aTextFormat.Dispose()
        aTextFormat = Nothing

        Return lDrawn
    End Function

    ''' <summary>
    ''' When ShowStringTrimming drew, the tooltip shows the label text, followed on a new line by
    ''' aToolTipText if that is not blank; otherwise it shows aToolTipText alone. aToolTipText is
    ''' trimmed, so it must not be Nothing.
    ''' </summary>
    Private Shared Sub ShowLabelStringTrimmingIntern(ByVal e As PaintEventArgs, ByVal aLabel As Label, ByVal aLabelStringFormat As StringFormat, _
                                                     ByVal aRequiredTextSize As SizeF, ByVal aToolTip As ToolTip, ByVal aToolTipText As String)
        Dim lTrimmed As Boolean
        Dim lToolTipText As String

        lTrimmed = ShowStringTrimming(e, aLabel.Text, aLabel.Font, aLabel.ForeColor, _
                                    aLabel.BackColor, aLabel.ClientRectangle, _
                                    aLabelStringFormat, aRequiredTextSize, aLabel.Image, True, aLabel.ImageAlign)
        If lTrimmed Then
            lToolTipText = aLabel.Text
            If Not aToolTipText.Trim.Equals(String.Empty) Then
                lToolTipText = lToolTipText & Environment.NewLine & aToolTipText
            End If
            aToolTip.SetToolTip(aLabel, lToolTipText)
        Else
            aToolTip.SetToolTip(aLabel, aToolTipText)
        End If
    End Sub

    ''' <summary>
    ''' Aktualisiere das StringFormat entsprechend der Ausrichtung des Labels
    ''' </summary>
    ''' <param name="aLabel">Aktuelles Label</param>
    ''' <param name="aStringFormat">StringFormat zum Aktualisire</param>
    ''' <returns>Angepasstes StringFormat</returns>
    Private Shared Function GetStringFormatAlignment(ByVal aLabel As Label, ByVal aStringFormat As StringFormat) As StringFormat
        ' Add the Vertical Alignment
        Select Case aLabel.TextAlign
            ' The middle row centres vertically and the bottom row aligns to the bottom. Top
            ' alignments leave LineAlignment at its default.
            Case ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight
                aStringFormat.LineAlignment = StringAlignment.Center
            Case ContentAlignment.BottomCenter, ContentAlignment.BottomLeft, ContentAlignment.BottomRight
                aStringFormat.LineAlignment = StringAlignment.Far
        End Select
        ' Add the Alignment
        Select Case aLabel.TextAlign
            ' Each column of ContentAlignment maps to one horizontal StringAlignment: Left to
            ' Near, Center to Center, and Right to Far.
            Case ContentAlignment.BottomLeft, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft
                aStringFormat.Alignment = StringAlignment.Near
            Case ContentAlignment.BottomCenter, ContentAlignment.MiddleCenter, ContentAlignment.TopCenter
                aStringFormat.Alignment = StringAlignment.Center
            Case ContentAlignment.BottomRight, ContentAlignment.MiddleRight, ContentAlignment.TopRight
                aStringFormat.Alignment = StringAlignment.Far
        End Select
        ' Set Dots at Trimming
        aStringFormat.Trimming = StringTrimming.EllipsisCharacter
        ' NoWrap keeps the text on one line, so the ellipsis trimming cuts at the right edge
        ' instead of wrapping onto further lines.
        aStringFormat.FormatFlags = StringFormatFlags.NoWrap

        Return aStringFormat
    End Function
    
    ''' <summary>
    ''' Aktualisiere das StringFormat entsprechend der Ausrichtung des TextBox
    ''' </summary>
    ''' <param name="aText">Aktuelle TextBox</param>
    ''' <param name="aStringFormat">StringFormat zum Aktualisire</param>
    ''' <returns>Angepasstes StringFormat</returns>
    Private Shared Function GetStringFormatAlignment(ByVal aText As TextBox, ByVal aStringFormat As StringFormat) As StringFormat
        ' Add the Vertical Alignment
        aStringFormat.LineAlignment = StringAlignment.Center
        ' Add the Alignment
        Select Case aText.TextAlign
            ' A TextBox has only horizontal alignment, so vertical placement stays centred and
            ' only Near, Center or Far is chosen here.
            Case HorizontalAlignment.Left
                aStringFormat.Alignment = StringAlignment.Near
            Case HorizontalAlignment.Center
                aStringFormat.Alignment = StringAlignment.Center
            Case HorizontalAlignment.Right
                aStringFormat.Alignment = StringAlignment.Far
        End Select
        ' Set Dots at Trimming
        aStringFormat.Trimming = StringTrimming.EllipsisCharacter
        aStringFormat.FormatFlags = StringFormatFlags.NoWrap

        Return aStringFormat
    End Function


    ''' <summary>
    ''' Public measurement for a label or text box. The format built from the control's alignment is
    ''' disposed by Using once the size is known, and the result can be passed to the
    ''' ShowLabelStringTrimming overloads that take a size.
    ''' </summary>
    Public Shared Function ReqiuredMeasuredSize(ByVal aGraphics As Graphics, ByVal aLabel As Windows.Forms.Label) As SizeF
        Using lLabelStringFormat As StringFormat = GetStringFormatAlignment(aLabel, New StringFormat)
            Return ReqiuredMeasuredSize(aGraphics, aLabel.Text, aLabel.Font, aLabel.ClientRectangle, lLabelStringFormat)
        End Using
    End Function

    Public Shared Function ReqiuredMeasuredSize(ByVal aGraphics As Graphics, ByVal aText As Windows.Forms.TextBox) As SizeF
        Using lTextStringFormat As StringFormat = GetStringFormatAlignment(aText, New StringFormat)
            Return ReqiuredMeasuredSize(aGraphics, aText.Text, aText.Font, aText.ClientRectangle, lTextStringFormat)
        End Using
    End Function

    ''' <summary>
    ''' Measures on every paint with the paint event's Graphics before drawing, so the size matches
    ''' the current text and font.
    ''' </summary>
    Public Shared Sub ShowLabelStringTrimming(ByVal e As PaintEventArgs, ByVal aLabel As Windows.Forms.Label, ByVal aToolTip As System.Windows.Forms.ToolTip, ByVal aToolTipText As String)
        Dim lLabelStringFormat As StringFormat
        Dim lRequiredTextSize As SizeF

        lLabelStringFormat = GetStringFormatAlignment(aLabel, New StringFormat)
        lRequiredTextSize = ReqiuredMeasuredSize(e.Graphics, aLabel.Text, aLabel.Font, aLabel.ClientRectangle, lLabelStringFormat)

        ShowLabelStringTrimmingIntern(e, aLabel, lLabelStringFormat, lRequiredTextSize, aToolTip, aToolTipText)

    End Sub

    ''' <summary>
    ''' Takes a size measured earlier, for example by the public ReqiuredMeasuredSize, so the text
    ''' is not remeasured on each paint; that size alone decides whether trimming is drawn.
    ''' </summary>
    Public Shared Sub ShowLabelStringTrimming(ByVal e As PaintEventArgs, ByVal aLabel As Windows.Forms.Label, ByVal aRequiredTextSize As SizeF, ByVal aToolTip As System.Windows.Forms.ToolTip, ByVal aToolTipText As String)
        Dim lLabelStringFormat As StringFormat

        lLabelStringFormat = GetStringFormatAlignment(aLabel, New StringFormat)

        ShowLabelStringTrimmingIntern(e, aLabel, lLabelStringFormat, aRequiredTextSize, aToolTip, aToolTipText)

    End Sub

    ''' <summary>
    ''' Variant without a tooltip that also skips clearing the background, leaving whatever was
    ''' painted before; the result tells the caller whether anything was drawn.
    ''' </summary>
    Public Shared Function ShowLabelStringTrimming(ByVal e As PaintEventArgs, ByVal aLabel As Windows.Forms.Label, ByVal aRequiredTextSize As SizeF) As Boolean
        Dim lLabelStringFormat As StringFormat

        lLabelStringFormat = GetStringFormatAlignment(aLabel, New StringFormat)

        Return ShowStringTrimming(e, aLabel.Text, aLabel.Font, aLabel.ForeColor, _
                                   aLabel.BackColor, aLabel.ClientRectangle, _
                                   lLabelStringFormat, aRequiredTextSize, aLabel.Image, False, aLabel.ImageAlign)
    End Function

End Class
End Namespace

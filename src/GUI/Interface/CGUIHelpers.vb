' Collects shared WinForms helpers that turn configuration strings into colors, fonts, icons and
' absolute paths. It also holds thin user32 and uxtheme wrappers for window messages, window
' themes and redraw suspension. Configured image paths flow through GetAbsolutePath into
' GetSizedIconByPath or GetSizedIconImageByPath, which return Nothing for a missing file instead
' of throwing. Every member is Shared and the class keeps no state between calls. SuspendDrawing
' and ResumeDrawing must be called in pairs on the same control, since nothing else turns
' redrawing back on.
Imports System.Runtime.InteropServices
Imports System.IO

Namespace GUI.Interface
Public Class CGUIHelpers

#Region "Constants"

    ' Constants für Messages
    Private Const WM_USER As Integer = &H400
    ''' <summary>
    ''' Common-control messages shared by several control classes; CCM_SETBKCOLOR works out to
    ''' &amp;H2001 and is reused below as the background-color message for both status bars and
    ''' progress bars.
    ''' </summary>
    Private Const CCM_FIRST As Integer = &H2000      ' Common control shared messages 
    Private Const CCM_SETBKCOLOR As Integer = (CCM_FIRST + 1)
    ''' <summary>
    ''' Status bar messages are offsets from WM_USER (&amp;H400), so SB_GETRECT is &amp;H40A and
    ''' SB_GETBORDERS is &amp;H407.
    ''' </summary>
    Public Const SB_GETRECT As Integer = WM_USER + 10
    Public Const SB_GETBORDERS As Integer = WM_USER + 7
    Public Const SB_SETBKCOLOR As Integer = CCM_SETBKCOLOR   ' lParam = bkColor 
    Private Const SB_SETICON As Integer = WM_USER + 15
    'This service is not implemented in unicode
    Private Const SB_SETTEXTA As Integer = WM_USER + 1
    'SB_SETTEXT chooses between ANSI and UNICODE based on your compilation setting.
    Private Const SB_SETTEXT As Integer = SB_SETTEXTA

    ''' <summary>
    ''' The progress bar's bar color message is WM_USER + 9 = &amp;H409, while its background color
    ''' reuses the shared common-control message.
    ''' </summary>
    Public Const PBM_SETBARCOLOR As Integer = WM_USER + 9
    Public Const PBM_SETBKCOLOR As Integer = CCM_SETBKCOLOR  '0x2001

#End Region

#Region "Component Configuration"

#Region "Sized Icon"


    ''' <summary>
    ''' Mirrors the Win32 RECT layout field for field, so the ByRef SendMessage overload can let the
    ''' control write a rectangle back, for example for SB_GETRECT; the field order must stay left,
    ''' top, right, bottom.
    ''' </summary>
    Structure RECT
        ' Fields
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    ''' <summary>
    ''' Releases a native icon handle; ConvertToIcon needs it because the handle from
    ''' Bitmap.GetHicon is not freed by Icon.FromHandle.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="DestroyIcon")> _
    Private Shared Function DestroyIcon(ByVal handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The three overloads differ only in how lParam is marshalled: a RECT the native side fills
    ''' in, an Integer array, or a plain value such as a color.
    ''' </summary>
    <DllImport("USER32.DLL")> _
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As RECT) As Integer
    End Function
    <DllImport("USER32.DLL")> _
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam() As Integer) As Integer
    End Function
    <DllImport("USER32.DLL")> _
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' Both uxtheme imports are only called inside Try blocks below, so a failing load of the
    ''' library yields False or IntPtr.Zero instead of an exception.
    ''' </summary>
    <DllImport("uxtheme.dll")> _
    Private Shared Function SetWindowTheme(ByVal HWnd As IntPtr, ByVal SubAppName As String, ByVal SubIdList As String) As Integer
    End Function
    <DllImport("uxtheme.dll")> _
    Private Shared Function GetWindowTheme(ByVal HWnd As IntPtr) As IntPtr
    End Function

#End Region

#End Region

#Region "Farben Konfiguration"

    ''' <summary>
    ''' Accepts either one token (a color name or an HTML form such as #FF0000) or three or four
    ''' comma-separated numbers; a 0x prefix is rewritten to the VB &amp;H form so hex parts convert
    ''' through CInt. A two-part string, more than four parts, or a number outside 0 to 255 gives
    ''' Color.Empty, which callers can test with IsEmpty.
    ''' </summary>
    Public Shared Function ColorFromConfiguration(ByVal aColorCfgString As String) As System.Drawing.Color
        Dim lSearchColorStr As String

        lSearchColorStr = aColorCfgString.Trim.Replace("0x", "&H")

        With lSearchColorStr.Split(",")

            If .Length = 1 Then
                Dim lColor As Color

                ' FromName does not fail on an unknown name; it yields a color whose IsKnownColor
                ' is False, which routes the token to the HTML parser.
                lColor = Drawing.Color.FromName(.GetValue(0))
                If lColor.IsKnownColor Then
                    Return lColor
                Else
                    Try
                        ' FromHtml throws on text it cannot read, and the Catch turns that into
                        ' Color.Empty.
                        lColor = ColorTranslator.FromHtml(.GetValue(0))
                        If Not lColor.IsEmpty Then
                            Return lColor
                        Else
                            Return Drawing.Color.Empty
                        End If
                    Catch ex As Exception
                        Return Drawing.Color.Empty
                    End Try

                End If
            ElseIf .Length < 3 Then
                Return Drawing.Color.Empty
            ElseIf .Length > 4 Then
                Return Drawing.Color.Empty
            Else
                ' Three parts are red, green and blue; four parts are alpha, red, green and blue.
                ' So "255,0,0" is opaque red and "128,255,0,0" is half-transparent red.
                Dim lRGB(.Length - 1) As Integer

                For n As Integer = 0 To .Length - 1
                    If IsNumeric(.GetValue(n)) Then
                        lRGB(n) = CInt(.GetValue(n))
                        If Not (0 <= lRGB(n) And lRGB(n) <= 255) Then
                            Return Drawing.Color.Empty
                        End If
                    End If
                Next
                If .Length = 3 Then
                    Return Drawing.Color.FromArgb(lRGB(0), lRGB(1), lRGB(2))
                End If
                If .Length = 4 Then
                    Return Drawing.Color.FromArgb(lRGB(0), lRGB(1), lRGB(2), lRGB(3))
                End If
            End If

        End With
        Return Drawing.Color.Empty
    End Function

#End Region

#Region "Schriftarten Konfiguration"

    ''' <summary>
    ''' Parses with FontConverter under the invariant culture, so a size such as 8.25pt uses a dot
    ''' as decimal separator regardless of the user's locale; any parse error yields Nothing instead
    ''' of an exception.
    ''' </summary>
    Public Shared Function FontFromConfiguration(ByVal aFontCfgString As String) As System.Drawing.Font
        Dim lSearchFontStr As String

        lSearchFontStr = aFontCfgString.Trim

        Dim lFC As New FontConverter
        Dim newFont As Drawing.Font

        Try
            newFont = lFC.ConvertFromString(Nothing, Globalization.CultureInfo.InvariantCulture, aFontCfgString)
            Return newFont
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#End Region

#Region "ImageList Handling"
    ''' <summary>
    ''' Replaces the caller's table through ByRef. The old table is emptied first, which also
    ''' affects other references to it, and a new one is then filled with one icon per source key,
    ''' loaded from the path stored as the value. A key whose file does not exist gets Nothing.
    ''' </summary>
    Public Shared Sub CopyHashTable(ByVal aSourceImageList As Hashtable, ByRef aTargetImageList As Hashtable)
        Dim lKey As String
        Dim lValue As String
        If Not aTargetImageList Is Nothing Then
            aTargetImageList.Clear()
        End If
        aTargetImageList = New Hashtable
        For Each lKey In aSourceImageList.Keys
            lValue = aSourceImageList.Item(lKey)
            aTargetImageList.Add(lKey, GetIconByPath(lValue))
        Next
    End Sub

    ''' <summary>
    ''' File.Exists returns False for Nothing, empty or inaccessible paths, so all of these give
    ''' Nothing; an existing file that is not an icon still throws from the Icon constructor.
    ''' </summary>
    Public Shared Function GetIconByPath(ByVal aPath As String) As Icon
        If File.Exists(aPath) Then
            Return New Icon(aPath)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The width and height make the Icon constructor pick the closest image of that size in the
    ''' file, 16 by 16 by default.
    ''' </summary>
    Public Shared Function GetSizedIconByPath(ByVal aImgPath As String, Optional ByVal aWidthHeight As Integer = 16) As Icon
        If aImgPath = "" Or aImgPath Is Nothing Then
            Return Nothing
        End If
        If Not File.Exists(aImgPath) Then
            Return Nothing
        End If
        Return New Icon(aImgPath, aWidthHeight, aWidthHeight)
    End Function

    ''' <summary>
    ''' Returns a bitmap at aImageSize taken from the icon image closest to that size; aIcon itself
    ''' stays with the caller to dispose.
    ''' </summary>
    Public Shared Function GetSizedIconImage(ByVal aIcon As Icon, ByVal aImageSize As Size) As Image
        Dim lResizedIcon As New Icon(aIcon, aImageSize)
        Dim lIconImage As Bitmap = lResizedIcon.ToBitmap
        ' The bitmap is taken before the resized icon, which owns its handle, is disposed.
        lResizedIcon.Dispose()
        Return lIconImage
    End Function

    ''' <summary>
    ''' ToBitmap yields a separate bitmap, so the icon is disposed here and the caller owns only the
    ''' returned image.
    ''' </summary>
    Public Shared Function GetSizedIconImageByPath(ByVal aImgPath As String, Optional ByVal aWidthHeight As Integer = 16) As Image
        Dim lIcon As Icon
        lIcon = GetSizedIconByPath(aImgPath, aWidthHeight)
        If lIcon Is Nothing Then
            Return Nothing
        End If
        Dim lIconImage As Image = lIcon.ToBitmap
        lIcon.Dispose()
        Return lIconImage
    End Function


    ''' <summary>
    '''  Konvertiert eine Applikations-Konfigurations-Pfad in einen absoluten Pfad namens aApplPath 
    ''' </summary>
    ''' <param name="aConfigPath">Konfigurierte Pfadangabe von beliebiger Dateien</param>
    ''' <param name="aApplPath">Anwendungspfad einer SW-Komponente bzw. Ordner der die Dateien enthält.</param>
    ''' <returns>Absolute Pfadangabe</returns>
    Public Shared Function GetAbsolutePath(ByVal aConfigPath As String, ByVal aApplPath As String) As String
        Dim lPathSpecified As Boolean
        Dim lAbsolutePath As String

        If aConfigPath Is Nothing OrElse aConfigPath = String.Empty Then
            Return String.Empty
        End If

        'Entweder aConfigPath oder aApplPath muss relativ oder leer sein.
        'Ist aConfigPath relativ oder leer kann es sowohl relativ als auch absolut sein

        'Ermittle, ob aConfigPath absolut angegeben ist
        lPathSpecified = (System.IO.Path.GetPathRoot(aConfigPath) <> "")

        ' A rooted path such as C:\Icons\a.ico or \Icons\a.ico is used as is; a relative one such
        ' as icons\a.ico with aApplPath C:\App becomes C:\App\icons\a.ico.
        If Not lPathSpecified Then
            'Pfad ist nicht angegeben
            If aApplPath Is Nothing OrElse aApplPath = String.Empty Then
                ' A relative path with no application folder to anchor it is treated like a
                ' missing entry.
                Return String.Empty
            End If
            lAbsolutePath = System.IO.Path.Combine(aApplPath, aConfigPath)
        Else
            'Absolute Pfadangabe
            lAbsolutePath = aConfigPath
        End If

        ' GetFullPath resolves . and .. segments and a drive-less root against the current
        ' directory, so ..\img\a.ico under C:\App\bin gives C:\App\img\a.ico; it throws on
        ' malformed paths.
        lAbsolutePath = System.IO.Path.GetFullPath(lAbsolutePath)

        Return lAbsolutePath
    End Function

    ''' <summary>
    ''' Both configured lookups fix the size at 16 pixels and return Nothing when the entry is empty
    ''' or the file is missing.
    ''' </summary>
    Public Shared Function GetConfiguredImage(ByVal configStr As String, ByVal applPath As String) As Image
        ' sehr unperformant: erst ein Icon laden, dann das Icon wiederum durch ToBitmap() in ein Image umwandeln
        Return GetSizedIconImageByPath(GetAbsolutePath(configStr, applPath), 16)
    End Function

    Public Shared Function GetConfiguredIcon(ByVal configStr As String, ByVal applPath As String) As Icon
        Return GetSizedIconByPath(GetAbsolutePath(configStr, applPath), 16)
    End Function

#End Region

    ''' <summary>
    ''' Copies the image into a Bitmap, asks GDI+ for a native icon handle, builds the returned Icon
    ''' from it, then frees the handle with DestroyIcon, because Icon.FromHandle does not take
    ''' ownership of it. Nothing in gives Nothing out.
    ''' </summary>
    Public Shared Function ConvertToIcon(ByVal aImage As Image) As Icon
        Dim lIcon As Icon = Nothing
        If aImage Is Nothing Then Return Nothing
        Dim lBitmap As New Bitmap(aImage)
        Dim lHandleIcon As Icon = Icon.FromHandle(lBitmap.GetHicon)
        If Not lHandleIcon Is Nothing Then
            lIcon = New Icon(lHandleIcon, lHandleIcon.Size)
            DestroyIcon(lHandleIcon.Handle)
        End If
        lBitmap.Dispose()
        Return lIcon
    End Function

    ''' <summary>
    ''' A major version of 6 or higher gives True; below that the version must be at least 5.1. So
    ''' 4.x gives False, 5.0 gives False and 5.1 gives True.
    ''' </summary>
    Public Shared Function IsWinXpOrGreater() As Boolean
        If Environment.OSVersion.Version.Major < 6 Then
            If Environment.OSVersion.Version.Major < 5 Then Return False
            If Environment.OSVersion.Version.Minor < 1 Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' True only when SetWindowTheme reports 0 (S_OK); a failed call or an exception from loading
    ''' uxtheme gives False.
    ''' </summary>
    Public Shared Function SetNoWindowTheme(ByVal aHWnd As IntPtr) As Boolean
        Try
            Return SetWindowTheme(aHWnd, "", "") = 0
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the window's theme handle, or IntPtr.Zero when the call throws; the native call also
    ''' returns zero when no theme is applied.
    ''' </summary>
    Public Shared Function GetWindowThemeByHandle(ByVal aHWnd As IntPtr) As IntPtr
        Try
            Return GetWindowTheme(aHWnd)
        Catch ex As Exception
        End Try
        Return IntPtr.Zero
    End Function

#Region "Verhalten von Komponenten"

    ''' <summary>
    ''' Extra overload with a Boolean wParam, used here for WM_SETREDRAW: False stops the window
    ''' from repainting and True allows it again.
    ''' </summary>
    Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Boolean, ByVal lParam As Integer) As Integer
    Private Const WM_SETREDRAW As Int32 = 11

    ''' <summary>
    ''' Sendet eine Meldung, die Komponente bis auf Widerruf nicht mehr neuzeichnen zu lassen
    ''' </summary>
    ''' <param name="parent">Anzuhaltendes Widget bzw. Komponente</param>
    Public Shared Sub SuspendDrawing(ByVal parent As System.Windows.Forms.Control)
        ' Reading Handle creates the window handle if it does not exist yet. Until ResumeDrawing
        ' runs, changes to the control and its children are not painted.
        SendMessage(parent.Handle, WM_SETREDRAW, False, 0)
    End Sub

    ''' <summary>
    ''' Sendet eine Meldung, die Komponente wieder aktualisieren zu lassen
    ''' </summary>
    ''' <param name="parent">Fortzusetzendes Widget bzw. Komponente</param>
    Public Shared Sub ResumeDrawing(ByVal parent As System.Windows.Forms.Control)
        SendMessage(parent.Handle, WM_SETREDRAW, True, 0)
        ' Re-enabling redraw does not repaint by itself, so Refresh invalidates the control and
        ' paints it at once to show the changes made while it was suspended.
        parent.Refresh()
    End Sub

#End Region

End Class
End Namespace

Imports System
Imports System.Windows.Forms

Namespace GUI.Interface

#Region "Öffentliche Enumerationen"

    ''' <summary>
    ''' Enumeration für die Namen der in der Konfiguration
    ''' zu ladenden Tabellen.
    ''' </summary>
    Public Enum TableNames
        ''' <summary>
        ''' TabelLoader für Allgemeine Einstellungen.
        ''' </summary>
        DTM_GUI_COMMON = 0
        ''' <summary>
        ''' TabelLoader für die Personenidentifikationsleiste.
        ''' </summary>
        DTM_GUI_IDENT_AREA = 1
        ''' <summary>
        ''' TabelLoader für die Toolbars oberhalb der personenbezogenen DTMs.
        ''' </summary>
        DTM_GUI_TOOLBAR = 2
        ''' <summary>
        ''' TabelLoader für die Navigationsleiste.
        ''' </summary>
        DTM_GUI_NAVIGATION = 3
        ''' <summary>
        ''' TabelLoader für die Anwendungs-DTMs.
        ''' </summary>
        DTM_GUI_APP_AREA = 4
        ''' <summary>
        ''' TabelLoader für die Aktions-DTMs.
        ''' </summary>
        DTM_GUI_ACT_AREA = 5
        ''' <summary>
        ''' TabelLoader für die Statusbar.
        ''' </summary>
        DTM_GUI_STATUSBAR = 6
    End Enum

    ''' <summary>
    ''' Mögliche vertikale Ausrichtungen für Dynamic Table Layout Panels.
    ''' </summary>
    Public Enum VerticalAlignment
        ''' <summary>
        ''' Inhalt vertikal unten ausrichten.
        ''' </summary>
        Bottom
        ''' <summary>
        ''' Inhalt vertikal zentrieren.
        ''' </summary>
        Center
        ''' <summary>
        ''' Inhalt vertikal oben ausrichten.
        ''' </summary>
        Top
    End Enum

#End Region

End Namespace

Imports System.Windows.Forms
Imports System.Reflection

Imports DTMSystem = MIDETRA.DTM
Imports DTMFuncs = MIDETRA.DTM.PrivateFunctions

Namespace Model.PrivateFunctions

    ''' <summary>
    ''' Interface für das Framework, um Meldungen über die Benutzeroberfläche auszugeben.
    ''' </summary>
    Public Interface INotificationBinding

#Region "Public Functions"

        ''' <summary>
        ''' Gibt eine Messagebox mit individuellem Text aus.
        ''' </summary>
        ''' <param name="aMethod">Referenz auf die aufrufende Methode (ME.GetType.GetMethod)</param>
        ''' <param name="aMsgText">Kurzbeschreibung des Fehlers</param>
        ''' <param name="aTitle">Titel der Meldung (optional)</param>
        ''' <param name="aButtons">Schaltflächen (optional)</param>
        ''' <param name="aIcon">Anzuzeigendes Symbol (optional)</param>
        ''' <param name="aDefButton">Standardknopf (optional)</param>
        ''' <param name="aHelpFile">Hilfedatei (optional)</param>
        ''' <param name="aHelpContext">Hilfekontext (optional)</param>
        ''' <returns>Dialogergebnis</returns>
        Function Message(ByVal aMethod As MethodBase, _
                         ByVal aMsgText As String, _
                         Optional ByVal aTitle As String = Nothing, _
                         Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, _
                         Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, _
                         Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                         Optional ByVal aHelpFile As String = Nothing, _
                         Optional ByVal aHelpContext As String = Nothing) As DialogResult

        ''' <summary>
        ''' Gibt eine Message-Box mit den Daten für eine Exception aus.
        ''' </summary>
        ''' <param name="aException">Aktuell vorliegende Exception</param>
        ''' <param name="aMethod">Referenz auf die aufrufende Methode (ME.GetType.GetMethod)</param>
        Sub Exception(ByVal aException As Exception, ByVal aMethod As MethodBase)

        ''' <summary>
        ''' Gibt eine Meldung im Trace aus.
        ''' </summary>
        ''' <param name="aMessage">Meldungstext</param>
        ''' <param name="aMethod">Referenz auf die aufrufende Methode (ME.GetType.GetMethod)</param>
        ''' <param name="aSeverity">Optional; Severity der Meldung im Trace</param>
        Sub Trace(ByVal aMessage As String, _
                  ByVal aMethod As MethodBase, _
                  Optional ByVal aSeverity As DTMFuncs.TSeverity = DTMFuncs.TSeverity.sevNormal)

        ''' <summary>
        ''' Gibt die Texte zu den angeforderen Schlüsseln aus dem angegebenen Wörterbuch zurück.
        ''' </summary>
        ''' <param name="aDictionary">Name des Wörterbuchs</param>
        ''' <param name="aKeys">Liste der gewünschten Schlüssel</param>
        ''' <returns>Liste der zugeordneten Texte</returns>
        Function GetDictionaryTexts(ByVal aDictionary As String, _
                                   ByVal aKeys() As String) As String()

        ''' <summary>
        ''' Editiert einen Parameter im Speicher unter Verwendung der externen Steuerung.
        ''' </summary>
        ''' <param name="aParameter">Gewünschter Parameter</param>
        ''' <param name="aValue">Neuer Wert</param>
        Sub EditParameterValue(ByVal aParameter As IParameterBinding, _
                               ByVal aValue As String)

        ''' <summary>
        ''' Löst die Aktion aus.
        ''' </summary>
        Function DoParameterAction(ByVal aParameter As IParameterBinding) As Boolean

        ''' <summary>
        ''' Führt die weiteren Bearbeitung vor den Editieren durch(Werte aufzulisten).
        ''' </summary>
        ''' <param name="aParameter">
        ''' Der zu betroffene Parametername
        ''' </param>
        ''' <returns>
        ''' Sagt, ob der Parameter editiert oder nicht
        ''' </returns>
        Function DoPreEdit(ByVal aParameter As IParameterBinding) As Boolean

#End Region

    End Interface 'INotificationBinding

End Namespace

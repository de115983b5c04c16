Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports TalteVan.MacroSheet

''' <summary>
''' The class SOLIDWORKS loads: joins MacroSheetMain to SOLIDWORKS and puts the admin, user, options
''' and exchange windows into the MacroSheet menu of parts and assemblies.
''' </summary>
Public NotInheritable Class SwAddin
    Implements ISwAddin

    ' Menu entry and callback of each command. SOLIDWORKS calls the callback by its name on this
    ' object.
    Private Shared ReadOnly Commands As String(,) = {
        {"Admin@MacroSheet", "RunAdminUi"}, {"Benutzer@MacroSheet", "RunUserUi"},
        {"Optionen@MacroSheet", "RunOptionsUi"}, {"PDM Teiletausch@MacroSheet", "RunPartExchangeUi"}}
    Private Shared ReadOnly DocumentTypes As swDocumentTypes_e() = {swDocumentTypes_e.swDocPART, swDocumentTypes_e.swDocASSEMBLY}
    Private _swApp As SldWorks
    Private _main As MacroSheetMain

    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements ISwAddin.ConnectToSW
        _swApp = CType(ThisSW, SldWorks)
        _main = New MacroSheetMain(_swApp)
        _swApp.SetAddinCallbackInfo2(0, Me, Cookie)
        For Each documentType In DocumentTypes
            For i = 0 To Commands.GetUpperBound(0)
                _swApp.AddMenuItem5(documentType, Cookie, Commands(i, 0), -1, Commands(i, 1), "", My.Resources.Languages.Language.MenuHint, "")
            Next
        Next
        Return True
    End Function

    Public Function DisconnectFromSW() As Boolean Implements ISwAddin.DisconnectFromSW
        For Each documentType In DocumentTypes
            For i = 0 To Commands.GetUpperBound(0)
                _swApp.RemoveMenu(documentType, Commands(i, 0), Commands(i, 1))
            Next
        Next
        Return True
    End Function

    Public Sub RunAdminUi()
        _main.RunAdminUi()
    End Sub

    Public Sub RunUserUi()
        _main.RunUserUi()
    End Sub

    Public Sub RunOptionsUi()
        _main.RunOptionsUi()
    End Sub

    Public Sub RunPartExchangeUi()
        _main.RunPartExchangeUi()
    End Sub
End Class

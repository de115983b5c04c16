' Drives the admin and user forms from code: each call builds a form, shows and hides it, performs
' one action, then closes it. WriteValuesToSheet holds the admin workbook lock while it sets cells
' on the first worksheet and saves. It then releases the lock before clicking the form's test
' button.
Imports SpreadsheetGear
Imports TalteVan.Forms

Namespace MacroSheet
Public Class ExternalAccess
    Public Sub WriteValuesToSheet(cellsAndValues As Dictionary(Of String, String))
        Dim ui = GetAdminUi()
        If ui IsNot Nothing Then
            Try
                ui.AdminWb.GetLock()
                Try
                    For Each kvp As KeyValuePair(Of String, String) In cellsAndValues
                        ' Each key is a cell address on the first worksheet, such as "B4", and
                        ' each value is written as text.
                        ui.AdminWb.ActiveWorkbook.Worksheets(0).Range(kvp.Key).Value = kvp.Value
                    Next
                    ui.AdminWb.ActiveWorkbook.Save()
                Finally
                    ui.AdminWb.ReleaseLock()
                End Try
                ' Runs after ReleaseLock, so the test action does not run under this lock.
                ui.tsbTest.PerformClick()
            Finally
                ui.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Performs a macro sheet and configuration refresh.
    ''' </summary>
    Public Sub RefreshModel()
        Dim ui As ExcelUser = GetUserUi()
        If ui IsNot Nothing Then
            ui.PerformRefresh()
            ui.Close()
        Else
            ' A null form means its construction or display threw, and GetUserUi swallowed that
            ' exception.
            Throw New Exception("Error while refreshing the model.")
        End If
    End Sub

    Private ReadOnly Property GetAdminUi As ExcelAdmin
        Get
            Dim admin As ExcelAdmin
            Try
                admin = New ExcelAdmin(False)
                admin.ApiCall = True
                ' Show followed by Hide lets the form load while keeping it off screen. Any
                ' failure here makes the property return Nothing.
                admin.Show()
                admin.Hide()
            Catch ex As Exception
                admin = Nothing
            End Try
            Return admin
        End Get
    End Property

    Private ReadOnly Property GetUserUi As ExcelUser
        Get
            Dim userUI As ExcelUser = Nothing
            Try
                userUI = New ExcelUser()
                userUI.Show()
                userUI.Hide()
            Catch ex As Exception
                userUI = Nothing
            End Try
            Return userUI
        End Get
    End Property
End Class
End Namespace

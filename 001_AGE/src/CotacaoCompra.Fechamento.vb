' Releases the purchase quote form's resources when it closes and helps leave pending edits before
' exit. On close it calls OForm.Funcs.DelFormquery with the form name, clears images and the
' clipboard, disposes the five data tables and drops the helper objects, then disposes itself.
' CheckExitForm checks the focused control: a text box has its shared validation handlers removed
' and is returned, while a grid cell editor has its edit cancelled through ResetCell.
Partial Public Class CotacaoCompra
    Inherits Form

    Public Delegate Sub UpdateHandler(Hwnd As IntPtr, Trans As SqlClient.SqlTransaction, ByRef res As (Integer, String, String))

    Private Sub CotacaoCompra_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)

        BackgroundImage = Nothing

        ' Only panels placed directly on the form are cleared; nested panels keep their images.
        For Each X In Controls.OfType(Of Panel)()
            X.BackgroundImage = Nothing
        Next

        My.Computer.Clipboard.Clear()
        TTipForm = Nothing

        dtPedido.Dispose()
        dtItens.Dispose()
        dtEventos.Dispose()
        dtAdqui.Dispose()
        dtRemet.Dispose()

        clsLoteMinimo = Nothing
        clsAcesso = Nothing
        clsPerson = Nothing

        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Sub ResetCell(obGrid As MeGrid.Grid)

        With obGrid
            If .CurrentCell Is Nothing Then
                Exit Sub
            End If
            ' A cell not in edit mode is left untouched; otherwise the edit is discarded and the
            ' current cell moves to the first displayed one.
            If .CurrentCell.IsInEditMode Then 'IsInEditMode
                .EnterLeave = False
                .CancelEdit()
                .EndEdit()

                .CurrentCell = .FirstDisplayedCell
            End If
        End With
    End Sub

    Private Function CheckExitForm() As Control

        If ActiveControl Is Nothing Then
            Return Nothing
        End If

        Dim obData As Type
        Dim obEdit As DataGridViewTextBoxEditingControl

        obData = ActiveControl.GetType
        ' Matching is on the exact type, so a TextBox subclass falls to Case Else.
        Select Case obData
            Case GetType(TextBox)

                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated

                Return ActiveControl

            Case GetType(DataGridViewTextBoxEditingControl)
                obEdit = CType(ActiveControl, DataGridViewTextBoxEditingControl)
                ResetCell(obEdit.EditingControlDataGridView)
            Case Else
        End Select

        Return Nothing
    End Function

End Class

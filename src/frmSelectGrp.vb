Namespace Global.NORREZA02
    ''' <summary>
    ''' Opened by clsDMPayment.bTransferPatient when a removed payment group still has patients. It
    ''' lists the groups of the view other than the removed one; OK puts the chosen payGrp_id in
    ''' gsMoveID.
    ''' </summary>
    Public Class frmSelectGrp
        Inherits Form

        Public gsMoveID As String = ""
        ''' <summary>
        ''' DropDownList stops typed text, so SelectedValue can only come from a listed group.
        ''' </summary>
        Private cmbGrp As New ComboBox With {.Name = "cmbGrp", .DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(12, 12), .Width = 260}
        Private WithEvents btnOK As New Button With {.Name = "btnOK", .Location = New Point(116, 48)}
        ''' <summary>
        ''' Its DialogResult closes the dialog as Cancel with no handler, so gsMoveID stays empty.
        ''' </summary>
        Private btnCancel As New Button With {.Name = "btnCancel", .Location = New Point(197, 48), .DialogResult = DialogResult.Cancel}

        Public Sub New(ByVal psLang As String, ByVal piGuard As Integer, ByVal psRemovedGrpID As String, ByVal pvPayGrp As DataView)
            ' Any language code other than sc or en gets the traditional Chinese captions.
            Select Case psLang
                Case "sc"
                    Text = "选择类别"
                    btnOK.Text = "确定"
                    btnCancel.Text = "取消"
                Case "en"
                    Text = "Select Payment Group"
                    btnOK.Text = "OK"
                    btnCancel.Text = "Cancel"
                Case Else
                    Text = "選擇類別"
                    btnOK.Text = "確定"
                    btnCancel.Text = "取消"
            End Select
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(284, 83)
            Controls.AddRange(New Control() {cmbGrp, btnOK, btnCancel})
            AcceptButton = btnOK
            CancelButton = btnCancel

            ' The shown column follows the language code: en shows payGrp_item_name_en.
            cmbGrp.DisplayMember = "payGrp_item_name_" & psLang
            cmbGrp.ValueMember = "payGrp_id"
            ' The list is a view over a copy of pvPayGrp's visible rows, so the caller's view is
            ' left as it was. The view drops the row whose payGrp_id equals psRemovedGrpID and
            ' sorts by payGrp_order.
            cmbGrp.DataSource = New DataView(pvPayGrp.ToTable(), "payGrp_id <> " & psRemovedGrpID, "payGrp_order", DataViewRowState.CurrentRows)
        End Sub

        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
            ' With no group left to pick, OK does nothing: the dialog stays open and gsMoveID
            ' stays empty.
            If cmbGrp.SelectedValue Is Nothing Then Exit Sub
            gsMoveID = cmbGrp.SelectedValue.ToString
            ' Setting DialogResult closes a modal dialog as OK, and the caller then reads
            ' gsMoveID.
            DialogResult = DialogResult.OK
        End Sub
    End Class
End Namespace

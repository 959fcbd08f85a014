Imports DLL_DataManagement

''' <summary>
''' Adds each name=amount given on the command line as a voucher item, saves, and prints the
''' vouchers the database then holds.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim voucher As New clsDMVoucher("en", 0)
        Dim grd As New DataGridView With {.BindingContext = New BindingContext}
        voucher.RefreshVoucher(grd)

        For Each sArg As String In args
            Dim parts() As String = sArg.Split("="c)
            voucher.modifyVoucher(-1, grd.DataSource, "ADD", parts(0), voucher.TSTrans(parts(0), "sc"), parts(1), parts(0))
        Next
        If Not voucher.saveVoucherItem("example") Then Environment.Exit(1)

        voucher.RefreshVoucher(grd)
        For Each row As DataRowView In CType(grd.DataSource, DataView)
            Console.WriteLine(row("voucherItem_id").ToString & vbTab & row("voucherItem_name_en").ToString & vbTab & row("voucherItem_val").ToString)
        Next
    End Sub
End Module

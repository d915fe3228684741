''' <summary>
''' Shows a consultation's prescription details in the re-dispense grid, with their total and the
''' physicians: ReDispenseExample.exe language patientID consultationID, e.g. tc PAT001 C001.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim sLang As String = args(0), sPatID As String = args(1), sConsultID As String = args(2)
        Dim rd As New clsReDispense(sLang, 0)

        Dim frm As New Form With {.Text = sPatID & " " & sConsultID, .Width = 900, .Height = 400}
        Dim grd As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False}
        Dim cmbCMP As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        Dim lblTotal As New Label With {.Dock = DockStyle.Bottom}
        frm.Controls.AddRange({grd, cmbCMP, lblTotal})

        rd.refreshCMP(cmbCMP)
        Dim sUnit() As String = Nothing
        rd.addReDispColums(grd, rd.RefresColumnBrand(), rd.RefreshColumnUnit(sUnit), "0", Nothing, "lt")
        Dim dvDetail As DataView = rd.readPresDetail(rd.readPresInfo(sPatID, sConsultID))
        grd.DataSource = dvDetail
        lblTotal.Text = "Total: " & rd.CalTotalCost(dvDetail.Table).ToString("0.00")

        Application.Run(frm)
    End Sub

End Module

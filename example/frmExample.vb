Imports DLL_Item_Management

''' <summary>
''' Shows the item catalogue with its search boxes, and the combo rows of the picked item. The first
''' argument is the UI language (tc, sc or en), tc when none.
''' </summary>
Public Class frmExample
    Inherits Form

    Private im As clsItemManagement
    Private WithEvents cmbBrand As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150}
    Private WithEvents cmbFunction As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150}
    Private WithEvents txtKeyword As New TextBox With {.Width = 150}
    Private WithEvents grdHerb As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
    Private grdCombo As New DataGridView With {.Dock = DockStyle.Bottom, .Height = 200, .AllowUserToAddRows = False}

    ''' <summary>
    ''' The first command-line argument sets the language. With no argument, tc is used.
    ''' </summary>
    Public Shared Sub Main(ByVal args() As String)
        Application.Run(New frmExample(If(args.Length > 0, args(0), "tc")))
    End Sub

    Public Sub New(ByVal psLang As String)
        Text = "Items"
        Width = 1000
        Height = 700
        Dim pnlSearch As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 30}
        pnlSearch.Controls.AddRange({cmbBrand, cmbFunction, txtKeyword})
        ' WinForms docks controls from the last added to the first. pnlSearch therefore takes the
        ' top first, then grdCombo the bottom, and grdHerb fills what remains.
        Controls.AddRange({grdHerb, grdCombo, pnlSearch})

        im = New clsItemManagement(psLang, 0, "lt")
        im.fetchHerb(grdHerb)
        im.refreshSearchBrand(cmbBrand)
        im.refreshFunction(cmbFunction, True)
    End Sub

    Private Sub filter(ByVal sender As Object, ByVal e As EventArgs) Handles cmbBrand.SelectedIndexChanged, cmbFunction.SelectedIndexChanged, txtKeyword.TextChanged
        ' A handler can run while the form is still being built, before im exists or before the
        ' function box has a value. Both checks skip the filter until then.
        If im IsNot Nothing AndAlso cmbFunction.SelectedValue IsNot Nothing Then
            im.filterHerb(cmbBrand.Text, cmbFunction.SelectedValue.ToString, txtKeyword.Text, grdHerb.DataSource)
        End If
    End Sub

    Private Sub grdHerb_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grdHerb.SelectionChanged
        ' CurrentRow is Nothing while the grid is empty or has no current cell.
        If im IsNot Nothing AndAlso grdHerb.CurrentRow IsNot Nothing Then
            im.fetchCombo(grdCombo, grdHerb.CurrentRow.Cells("herb_id").Value.ToString)
        End If
    End Sub

End Class

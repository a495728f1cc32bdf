Imports MySqlConnector
Imports DLL_Connection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts on a database that holds only the rows written here, and on a shown form that
''' its grids and boxes go on.
''' </summary>
Public MustInherit Class TestBase
    Implements IDisposable

    ''' <summary>
    ''' One form per test. Grid and Box put their controls on it, so disposing the form also
    ''' disposes them.
    ''' </summary>
    Protected ReadOnly Form As New Form
    ''' <summary>
    ''' A Tick event makes this a WinForms timer: it fires on the UI thread, including inside a
    ''' modal message box's message loop, and WithEvents wires it to closeMessages.
    ''' </summary>
    Private WithEvents mTimer As New Timer With {.Interval = 50}
    ''' <summary>
    ''' Filled by closeMessages and cleared by Message before each call.
    ''' </summary>
    Private msMessages As String = ""

    ''' <summary>
    ''' Every test wipes and reseeds the same tables, which is why parallel runs are disabled for
    ''' the assembly.
    ''' </summary>
    Protected Sub New()
        For Each sTable As String In {"herb", "func", "location", "current_stock", "herbComboDtl"}
            Exec("DELETE FROM " & sTable)
        Next
        ' AddHerb's func argument refers to these two ids.
        Exec("INSERT INTO func VALUES (1, '補益'), (2, '清熱')")
        Exec("INSERT INTO location VALUES ('L1'), ('L2')")
        ' H002 is the only concentrated type, H003 the only combo, and H004 the only item with a
        ' barcode. RuleTests relies on H001's id, H004's name and barcode, and H003's components.
        AddHerb("H001", "當歸", "当归", "Angelica", "養和", "养和", "Yeung Wo", False, False, "", 1, "克", "克", "g")
        AddHerb("H002", "黃芪", "黄芪", "Astragalus", "養和", "养和", "Yeung Wo", True, False, "", 1, "克(濃)", "克(浓)", "g(Conc.)")
        AddHerb("H003", "四物湯", "四物汤", "Four Herbs", "草藥", "草药", "Herbal", False, True, "", 2, "克", "克", "g")
        AddHerb("H004", "甘草", "甘草", "Licorice", "天和", "天和", "Tin Wo", False, False, "4891234", 2, "包", "包", "pack")
        ' H003's components use combo_ids 1 to 3. The third is flagged TRUE and points at the
        ' concentrated H002 with its concentrated units.
        Exec("INSERT INTO herbComboDtl (herb_id, combo_id, herbComboDtl_type, herbComboDtl_herb_id, herbComboDtl_herb_amt, " & _
             "herbComboDtl_herb_unit_tc, herbComboDtl_herb_unit_sc, herbComboDtl_herb_unit_en, herbComboDtl_staff, herbComboDtl_update) VALUES " & _
             "('H003', 1, FALSE, 'H001', 2, '克', '克', 'g', 't', NOW()), ('H003', 2, FALSE, 'H004', 1, '包', '包', 'pack', 't', NOW()), " & _
             "('H003', 3, TRUE, 'H002', 1, '克(濃)', '克(浓)', 'g(Conc.)', 't', NOW())")
        Form.Show()
        ' The timer runs for the whole test, so any message box raised by the code under test is
        ' closed within about 50 ms.
        mTimer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
        Form.Dispose()
    End Sub

    Protected Shared Sub AddHerb(ByVal id As String, ByVal tc As String, ByVal sc As String, ByVal en As String, ByVal brandTc As String, _
                                 ByVal brandSc As String, ByVal brandEn As String, ByVal type As Boolean, ByVal combo As Boolean, _
                                 ByVal barcode As String, ByVal func As Integer, ByVal unitTc As String, ByVal unitSc As String, ByVal unitEn As String)
        ' The en value also fills herb_name_en_py, and the pinyin is computed from the sc name.
        ' Every seeded item has ratio 1, box stock units, herb_exp and tax exclusion off, and
        ' status 'Y'.
        Exec("INSERT INTO herb (herb_id, herb_name_tc, herb_name_sc, herb_name_en_lt, herb_name_en_py, herb_pinyin, herb_type, herb_brand_tc, " & _
             "herb_brand_sc, herb_brand_en, herb_barcode, func_id, herb_combo, herb_ratio, herb_pres_unit_tc, herb_pres_unit_sc, herb_pres_unit_en, " & _
             "herb_stk_unit_tc, herb_stk_unit_sc, herb_stk_unit_en, herb_exp, herb_tax_excluded, herb_status) VALUES (@id, @tc, @sc, @en, " & _
             "@en, @py, @type, @btc, @bsc, @ben, @bar, @func, @combo, 1, @utc, @usc, @uen, '盒', '盒', 'box', FALSE, FALSE, 'Y')", _
             "@id", id, "@tc", tc, "@sc", sc, "@en", en, "@py", New DLL_Item_Management.clsItemManagement("tc", 0, "lt").sItemPinyin(sc), _
             "@type", type, "@btc", brandTc, "@bsc", brandSc, "@ben", brandEn, "@bar", barcode, "@func", func, "@combo", combo, _
             "@utc", unitTc, "@usc", unitSc, "@uen", unitEn)
    End Sub

    Protected Shared Sub Exec(ByVal sql As String, ByVal ParamArray nameValue() As Object)
        Dim cmd As New MySqlCommand(sql)
        For i As Integer = 0 To nameValue.Length - 1 Step 2
            cmd.Parameters.AddWithValue(nameValue(i), nameValue(i + 1))
        Next
        ' A failed statement fails the test at once, so setup errors surface in the constructor.
        Assert.True(New clsDB().bExNonQuery(cmd, True))
    End Sub

    Protected Shared Function Table(ByVal sql As String) As DataTable
        Return New clsDB(sql).DataTable
    End Function

    Protected Function Grid() As DataGridView
        ' Turning off the new-row placeholder keeps Rows to bound rows only. Adding the grid to
        ' the form gives it the binding context it needs to build rows from a data source.
        Dim g As New DataGridView With {.AllowUserToAddRows = False}
        Form.Controls.Add(g)
        Return g
    End Function

    Protected Function Box() As ComboBox
        Dim c As New ComboBox
        Form.Controls.Add(c)
        Return c
    End Function

    ''' <summary>
    ''' The values of one column in the rows that the grid shows.
    ''' </summary>
    Protected Shared Function Shown(ByVal g As DataGridView, ByVal column As String) As String
        ' Joins in display order, for example "H001,H002". A cell whose Value is Nothing would
        ' throw.
        Return String.Join(",", g.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(column).Value.ToString))
    End Function

    Protected Shared Function VisibleColumns(ByVal g As DataGridView) As String
        ' Hidden columns are skipped, and each entry is the DataPropertyName, so an unbound column
        ' gives an empty entry.
        Return String.Join(",", g.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.DataPropertyName))
    End Function

    Protected Shared Function Items(ByVal c As ComboBox) As String
        ' GetItemText applies DisplayMember, so bound items give their shown text rather than a
        ' row type name.
        Return String.Join(",", Enumerable.Range(0, c.Items.Count).Select(Function(i) c.GetItemText(c.Items(i))))
    End Function

    ''' <summary>
    ''' Runs the call and gives the texts of the message boxes that it showed.
    ''' </summary>
    Protected Function Message(ByVal action As Action) As String
        ' action blocks while a modal box is open, and the timer closes that box from inside its
        ' loop. So only text from boxes raised by this call is collected.
        msMessages = ""
        action()
        Return msMessages
    End Function

    ''' <summary>
    ''' Closes each message box as it shows, so that no test blocks, and keeps its text.
    ''' </summary>
    Private Sub closeMessages(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        ' ToArray snapshots the forms because closing one changes Application.OpenForms. Only
        ' forms with a private msgbox_text field are read and closed. Texts are appended with no
        ' separator, so two boxes in one call give a single joined string.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            Dim fi = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If fi IsNot Nothing Then
                msMessages &= fi.GetValue(f).ToString
                f.Close()
            End If
        Next
    End Sub

End Class

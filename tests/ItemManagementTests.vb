Imports DLL_Item_Management

''' <summary>
''' One test for each task that a program gives clsItemManagement, from the call through the sibling
''' libraries to MariaDB and back.
''' </summary>
Public Class ItemManagementTests
    Inherits TestBase

    ''' <summary>
    ''' Runs once per language. The en case still shows herb_name_tc, next to the Latin English name
    ''' and the English brand.
    ''' </summary>
    <Theory>
    <InlineData("tc", "編號", "herb_id,herb_name_tc,herb_name_en_lt,type,herb_brand_tc,herb_barcode,func_name")>
    <InlineData("sc", "编号", "herb_id,herb_name_sc,herb_name_en_lt,type,herb_brand_sc,herb_barcode,func_name")>
    <InlineData("en", "Item ID", "herb_id,herb_name_tc,herb_name_en_lt,type,herb_brand_en,herb_barcode,func_name")>
    Public Sub FetchHerbShowsCatalogueAndReloads(ByVal lang As String, ByVal idHeader As String, ByVal columns As String)
        Dim im As New clsItemManagement(lang, 0, "lt")
        Dim g As DataGridView = Grid()
        im.fetchHerb(g)
        ' A second fetch into the same grid must still leave one set of columns and rows.
        im.fetchHerb(g)
        Assert.Equal(columns, VisibleColumns(g))
        Assert.Equal(idHeader, g.Columns("herb_id").HeaderText)
        ' Rows come back in herb_id order, as the ORDER BY of fetchHerb gives.
        Assert.Equal("H001,H002,H003,H004", Shown(g, "herb_id"))
        Assert.Equal("補益", g.Rows(0).Cells("func_name").Value)
        ' '*' is the type marker that fetchHerb's SQL sets when herb_type is true.
        Assert.Equal("*", g.Rows(1).Cells("type").Value)

        AddHerb("H005", "白芍", "白芍", "Peony", "養和", "养和", "Yeung Wo", False, False, "", 1, "克", "克", "g")
        ' The new row must reach the grid through reloadHerb alone, without rebinding.
        im.reloadHerb()
        Assert.Equal("H001,H002,H003,H004,H005", Shown(g, "herb_id"))
    End Sub

    <Fact>
    Public Sub FilterHerbByBrandFunctionKeywordAndType()
        Dim im As New clsItemManagement("en", 0, "lt")
        Dim g As DataGridView = Grid()
        im.fetchHerb(g)
        Dim dv As DataView = g.DataSource
        ' The manager is in English, so the brand is matched by its English name; "1" is a
        ' func_id.
        im.filterHerb("Yeung Wo", "1", "", dv)
        Assert.Equal("H001,H002", Shown(g, "herb_id"))
        ' "All" drops the brand condition, leaving only function 2.
        im.filterHerb("All", "2", "", dv)
        Assert.Equal("H003,H004", Shown(g, "herb_id"))
        ' The keyword is expected to match the id, the Chinese name, the English name, the pinyin
        ' initials or the barcode. Only the barcode leads to H004.
        For Each sKeyword As String In {"H001", "當", "angel", "DG", "4891234"}
            im.filterHerb("All", "0", sKeyword, dv)
            Assert.Equal(If(sKeyword = "4891234", "H004", "H001"), Shown(g, "herb_id"))
        Next
        ' Function "0" and an empty keyword set no condition, so the two extra flags alone narrow
        ' the view to H002.
        im.filterHerb("All", "0", "", dv, True, True)
        Assert.Equal("H002", Shown(g, "herb_id"))
    End Sub

    <Fact>
    Public Sub FetchHerbComboOffersIngredientsByType()
        Dim im As New clsItemManagement("tc", 0, "lt")
        Dim g As DataGridView = Grid()
        ' Only H001 and H004 are offered at first; the other two items are absent.
        im.fetchHerbCombo(g)
        Assert.Equal("herb_id,herb_name_tc,type,herb_brand_tc,herb_barcode,func_name", VisibleColumns(g))
        Assert.Equal("H001,H004", Shown(g, "herb_id"))
        ' True switches the view to the other kind of item, H002, and False switches it back.
        im.filterComboHerb(True, g.DataSource)
        Assert.Equal("H002", Shown(g, "herb_id"))
        im.filterComboHerb(False, g.DataSource)
        Assert.Equal("H001,H004", Shown(g, "herb_id"))
    End Sub

    <Fact>
    Public Sub FetchComboShowsRowsWithUnitDropDowns()
        Dim im As New clsItemManagement("sc", 0, "lt")
        Dim g As DataGridView = Grid()
        im.fetchCombo(g, "H003")
        ' Loading the same item twice must not double the rows or the columns.
        im.fetchCombo(g, "H003")
        Assert.Equal("herbComboDtl_herb_id,herbComboDtl_herb_name_sc,herbComboDtl_herb_brand_sc,herbComboDtl_herb_amt,herbComboDtl_herb_unit_sc", VisibleColumns(g))
        Assert.Equal("H001,H004,H002", Shown(g, "herbComboDtl_herb_id"))
        Assert.Equal("当归", g.Rows(0).Cells("herbComboDtl_herb_name_sc").Value)
        ' The amount column is formatted to one decimal place.
        Assert.Equal("2.0", g.Rows(0).Cells("herbComboDtl_herb_amt").FormattedValue)
        Dim unit As DataGridViewComboBoxColumn = g.Columns("herbComboDtl_herb_unit_sc")
        ' The drop-down is expected to list the fixed units first, followed by the units already
        ' stored.
        Assert.Equal("克(浓),克,钱,包", String.Join(",", unit.Items.Cast(Of String)))
        im.filterCombo(True, g.DataSource)
        Assert.Equal("H002", Shown(g, "herbComboDtl_herb_id"))
    End Sub

    <Fact>
    Public Sub AddRemoveAndLookUpComboRows()
        Dim im As New clsItemManagement("tc", 0, "lt")
        Dim picker As DataGridView = Grid()
        Dim combo As DataGridView = Grid()
        ' HerbID is set first, so addCombo can refuse an ingredient that H003 already holds.
        im.HerbID = "H003"
        im.fetchHerbCombo(picker)
        im.fetchCombo(combo, "H003")
        im.filterCombo(False, combo.DataSource)

        ' Message returns the text shown to the user. Picker row 0 is already in H003's list, so
        ' the first call reports a duplicate, while the True call adds silently.
        Assert.Equal("不可重複加入藥物", Message(Sub() im.addCombo(0, False, picker.DataSource)))
        Assert.Equal("", Message(Sub() im.addCombo(0, True, picker.DataSource)))
        Assert.Equal("H001,H004", Shown(combo, "herbComboDtl_herb_id"))
        im.filterCombo(True, combo.DataSource)
        Assert.Equal("H002,H001", Shown(combo, "herbComboDtl_herb_id"))
        ' The added row takes combo_id 4, following the item's existing combo rows.
        Assert.Equal("4", combo.Rows(1).Cells("combo_id").Value.ToString)
        Assert.Equal("H003", im.drCombo("H003").Item("herb_id"))

        ' The index counts rows of the view currently filtered, not of the whole table.
        im.removeCombo(0, False)
        Assert.Equal("H001", Shown(combo, "herbComboDtl_herb_id"))
        im.removeCombo(0, True)
        Assert.Equal("", Shown(combo, "herbComboDtl_herb_id"))
        im.filterCombo(False, combo.DataSource)
        Assert.Equal("H001,H004", Shown(combo, "herbComboDtl_herb_id"))
    End Sub

    <Fact>
    Public Sub RefreshBrandLinksChineseAndEnglishBoxes()
        Dim im As New clsItemManagement("sc", 0, "lt")
        Dim chi As ComboBox = Box()
        Dim eng As ComboBox = Box()
        ' The Chinese box lists brands in the manager's language, sc here, in the same order as
        ' the English box.
        im.refreshBrand(chi, eng)
        Assert.Equal("alrorio,天和,草药,养和", Items(chi))
        Assert.Equal("Cylara's,Tin Wo,Herbal,Yeung Wo", Items(eng))
        ' Picking a Chinese brand must move the linked English box to its pair.
        chi.SelectedIndex = 3
        Assert.Equal("Yeung Wo", eng.SelectedValue)
        ' H004's own brand drops out, leaving the tc brands of the other items.
        Assert.Equal("草藥,養和", String.Join(",", im.fetchHerbBrand("H004").Rows.Cast(Of DataRow).Select(Function(r) r("herb_brand_tc"))))
    End Sub

    <Theory>
    <InlineData("sc", "全部,养和,天和,草药", "养和")>
    <InlineData("en", "All,Herbal,Tin Wo,Yeung Wo", "Yeung Wo")>
    Public Sub RefreshSearchBrandListsBrandsThatFilterHerbFinds(ByVal lang As String, ByVal brands As String, ByVal brand As String)
        Dim im As New clsItemManagement(lang, 0, "lt")
        Dim c As ComboBox = Box()
        Dim g As DataGridView = Grid()
        im.refreshSearchBrand(c)
        Assert.Equal(brands, Items(c))
        ' Index 0 is the "All" entry, in the manager's language.
        Assert.Equal(0, c.SelectedIndex)
        im.fetchHerb(g)
        ' The brand text the box shows must be one that filterHerb matches.
        im.filterHerb(brand, "0", "", g.DataSource)
        Assert.Equal("H001,H002", Shown(g, "herb_id"))
    End Sub

    <Fact>
    Public Sub RefreshFunctionAddsAllRowForSearch()
        Dim im As New clsItemManagement("en", 0, "lt")
        Dim c As ComboBox = Box()
        ' True adds an "All" row whose value is 0, the function id that filterHerb treats as no
        ' condition.
        im.refreshFunction(c, True)
        Assert.Equal("All,補益,清熱", Items(c))
        Assert.Equal(0, c.SelectedValue)
        im.refreshFunction(c, False)
        Assert.Equal("補益,清熱", Items(c))
    End Sub

    <Fact>
    Public Sub RefreshUnitPutsFixedUnitsFirstAndLinksBoxes()
        Dim im As New clsItemManagement("tc", 0, "lt")
        Dim chi As ComboBox = Box()
        Dim eng As ComboBox = Box()
        im.refreshUnit(chi, eng, "pres")
        ' The three fixed units must come first and in this order. The remaining units are
        ' compared after sorting, since their order is not fixed.
        Assert.Equal("克(濃),克,錢", String.Join(",", Items(chi).Split(","c).Take(3)))
        Assert.Equal(New String() {"克", "克(濃)", "包"}.OrderBy(Function(s) s), Items(chi).Split(","c).Skip(3).OrderBy(Function(s) s))
        chi.SelectedIndex = 2
        ' Index 2 in the Chinese box pairs with "qian" in the English box.
        Assert.Equal("qian", eng.SelectedValue)
        im.refreshUnit(chi, eng, "stk")
        Assert.Equal("克(濃),克,錢,盒", Items(chi))
        ' Excluding H004 removes the unit that only H004 uses.
        Assert.Equal(New String() {"克", "克(濃)"}.OrderBy(Function(s) s), im.fetchHerbUnit("pres", "H004").Rows.Cast(Of DataRow).Select(Function(r) r("herb_unit_tc").ToString).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub CheckDupHerbFindsSameNameAndBrandOrBarcode()
        Dim im As New clsItemManagement("tc", 0, "lt")
        ' The same Chinese name and brand count as a duplicate.
        Assert.True(im.checkDupHerb("當歸", "", "養和", "", ""))
        ' Surrounding spaces are ignored when comparing the English name and brand.
        Assert.True(im.checkDupHerb("", " Angelica ", "", "Yeung Wo ", ""))
        ' The same name under another brand is not a duplicate.
        Assert.False(im.checkDupHerb("當歸", "", "天和", "", ""))
        Assert.False(im.checkDupHerb("新藥", "New", "天和", "Tin Wo", ""))
        ' A matching barcode alone makes a duplicate, even with a new name and brand.
        Assert.True(im.checkDupHerb("新藥", "New", "天和", "Tin Wo", "4891234"))
        im.EditMode = True
        ' In edit mode, the same name and brand no longer count as a duplicate.
        Assert.False(im.checkDupHerb("當歸", "", "養和", "", ""))
    End Sub

    <Fact>
    Public Sub PinyinAndStrokes()
        Dim im As New clsItemManagement("tc", 0, "lt")
        ' Simplified and traditional characters give the same initials. In the next line, the
        ' trailing " x" adds nothing.
        Assert.Equal("DG", im.sItemPinyin("当归"))
        Assert.Equal("DG", im.sItemPinyin("當歸 x"))
        Assert.Equal("DANG GUI", im.sItemFullPinyin("當歸"))
        ' A reading with an umlaut is written with V, so the full pinyin is "LV".
        Assert.Equal("LV CHA", im.sItemFullPinyin("绿茶"))
        ' The strokes of each character are summed, giving 13 for the two characters.
        Assert.Equal(13, im.iItemStroke("當歸"))
        Assert.Equal(6, im.iItemStroke("当"))
        Assert.Equal("", im.sItemPinyin("abc"))
        Assert.Equal("", im.sItemFullPinyin("abc"))
        ' Text without Chinese gives empty pinyin, yet a stroke count of 1.
        Assert.Equal(1, im.iItemStroke("a"))
    End Sub

    <Fact>
    Public Sub BInvalidNumberAcceptsOnlyNumbersAboveZero()
        Dim im As New clsItemManagement("en", 0, "lt")
        Dim bResult As Boolean
        ' A valid number shows no message and returns True.
        Assert.Equal("", Message(Sub() bResult = im.bInvalidNumber("2.5")))
        Assert.True(bResult)
        For Each s As String In {"0", "-1", "abc"}
            Assert.Equal("Input is not numeric, cannot be smaller than or equal to zero", Message(Sub() bResult = im.bInvalidNumber(s)))
            Assert.False(bResult)
        Next
    End Sub

    <Fact>
    Public Sub DrHerbFindsLoadedRowOrGivesNewOne()
        Dim im As New clsItemManagement("tc", 0, "lt")
        ' drHerb can find an existing row only after fetchHerb has loaded the table.
        im.fetchHerb(Grid())
        Assert.Equal("當歸", im.drHerb("H001").Item("herb_name_tc"))
        Dim dr As DataRow = im.drHerb("H999")
        ' An unknown id gives a new detached row that still carries every item column.
        Assert.Equal(DataRowState.Detached, dr.RowState)
        Assert.True(dr.Table.Columns.Contains("herb_regcode"))
    End Sub

    <Fact>
    Public Sub BInsertHerbStoresItemStockAndComboRows()
        Dim im As New clsItemManagement("tc", 0, "lt")
        Dim picker As DataGridView = Grid()
        im.fetchHerb(Grid())
        im.fetchHerbCombo(picker)
        ' An empty id gives an empty combo list, ready for a new item.
        im.fetchCombo(Grid(), "")
        ' Picker rows 0 and 1 are H001 and H004, as the assertions on the stored combo rows
        ' confirm.
        im.addCombo(0, False, picker.DataSource)
        im.addCombo(1, False, picker.DataSource)
        Dim dr As DataRow = NewItem(im, "H100", True)
        dr("herb_brand_en") = "Cylara's"
        ' True stores the combo amount "10" with its units, which the assertions read back as 10
        ' and 克.
        Assert.True(im.bInsertHerb(dr, True, "10", "克", "g", "staff"))

        Assert.Equal("Cylara's", Table("SELECT herb_brand_en FROM herb WHERE herb_id = 'H100'").Rows(0)(0))
        ' Inserting an item creates one stock row for each location.
        Assert.Equal("L1,L2", String.Join(",", Table("SELECT location_id FROM current_stock WHERE herb_id = 'H100' ORDER BY location_id").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        Dim dt As DataTable = Table("SELECT * FROM herbComboDtl WHERE herb_id = 'H100' ORDER BY combo_id")
        Assert.Equal("H001,H004", String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r("herbComboDtl_herb_id"))))
        ' The combo rows are numbered from 1 in the order they were added.
        Assert.Equal("1,2", String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r("combo_id"))))
        Assert.Equal(10D, CDec(dt.Rows(0)("herbComboDtl_combo_amt")))
        Assert.Equal("克", dt.Rows(0)("herbComboDtl_combo_unit_tc"))
        Assert.Equal("staff", dt.Rows(0)("herbComboDtl_staff"))
    End Sub

    <Fact>
    Public Sub BUpdateHerbSavesItemAndReplacesComboRows()
        Dim im As New clsItemManagement("tc", 0, "lt")
        im.fetchHerb(Grid())
        im.EditMode = True
        im.HerbID = "H003"
        im.fetchCombo(Grid(), "H003")
        ' Removing H001 before saving must replace the stored combo rows with what is left.
        im.removeCombo(0, False)
        Dim dr As DataRow = im.drHerb("H003")
        dr("herb_name_tc") = "四物湯(新)"
        Assert.True(im.bUpdateHerb(dr, False, "", "", "", "staff"))

        Assert.Equal("四物湯(新)", Table("SELECT herb_name_tc FROM herb WHERE herb_id = 'H003'").Rows(0)(0))
        Assert.Equal("H004", String.Join(",", Table("SELECT herbComboDtl_herb_id FROM herbComboDtl WHERE herb_id = 'H003'").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
    End Sub

    <Fact>
    Public Sub BUpdateHerbStatusSwitchesStatus()
        Dim im As New clsItemManagement("tc", 0, "lt")
        Assert.True(im.bUpdateHerbStatus("H001", "staff"))
        Assert.Equal("N", Table("SELECT herb_status FROM herb WHERE herb_id = 'H001'").Rows(0)(0))
        ' A second toggle brings the status back to Y.
        Assert.True(im.bUpdateHerbStatus("H001", "staff"))
        Assert.Equal("Y", Table("SELECT herb_status FROM herb WHERE herb_id = 'H001'").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' A new item that passes every check of bValidation.
    ''' </summary>
    Friend Shared Function NewItem(ByVal im As clsItemManagement, ByVal id As String, ByVal combo As Boolean) As DataRow
        ' An unknown id gives a detached row with every item column, ready to fill.
        Dim dr As DataRow = im.drHerb(id)
        For Each col As DataColumn In dr.Table.Columns
            ' Each column gets a value by type, so no DBNull is left in a Boolean, Decimal or
            ' String column before the fields below are set.
            If col.DataType Is GetType(Boolean) Then
                dr(col) = False
            ElseIf col.DataType Is GetType(Decimal) Then
                dr(col) = 1
            ElseIf col.DataType Is GetType(String) Then
                dr(col) = ""
            End If
        Next
        dr("herb_id") = id
        dr("herb_name_tc") = "新藥"
        dr("herb_name_sc") = "新药"
        dr("herb_name_en_lt") = "New Item"
        dr("herb_brand_tc") = "天和"
        dr("herb_brand_sc") = "天和"
        dr("herb_brand_en") = "Tin Wo"
        ' func_id 1 is one of the two functions that refreshFunction lists.
        dr("func_id") = 1
        dr("herb_combo") = combo
        dr("herb_status") = "Y"
        For Each sLang As String In {"tc", "sc", "en"}
            ' Both the prescription and the stock-in units are filled in every language.
            dr("herb_pres_unit_" & sLang) = "g"
            dr("herb_stk_unit_" & sLang) = "box"
        Next
        Return dr
    End Function

End Class

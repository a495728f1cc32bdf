Imports DLL_Item_Management

''' <summary>
''' The checks, the combo-row pruning and the rollback that the saves rest on.
''' </summary>
Public Class RuleTests
    Inherits TestBase

    ''' <summary>
    ''' Each case builds a fresh manager and a fresh row, so only its one edit separates it from an
    ''' item that would otherwise save. The expected text must equal everything the message boxes
    ''' showed during the call, so a case that raised two messages would also fail.
    ''' </summary>
    <Fact>
    Public Sub BInsertHerbRefusesEachFailedCheckWithItsMessage()
        ' Item1 is the expected message and Item2 edits the row. The explicit type arguments let
        ' each lambda be typed as Action(Of DataRow).
        Dim cases As New List(Of Tuple(Of String, Action(Of DataRow)))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("請輸入藥物編號", Sub(dr) dr("herb_id") = ""))
        ' TestBase seeds H001, so reusing that id collides with an existing item.
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("藥物編號重複", Sub(dr) dr("herb_id") = "H001"))
        ' TestBase seeds H004 with this tc name, and the expected text embeds the name and a brand
        ' in angle brackets.
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("已有相同的藥物<甘草>存在於品牌<天和>", Sub(dr) dr("herb_name_tc") = "甘草"))
        ' The trailing space is kept on purpose: this case expects the barcode to still clash with
        ' H004's seeded 4891234.
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("已有相同的藥物條碼", Sub(dr) dr("herb_barcode") = "4891234 "))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("請輸入藥物中文名稱", Sub(dr) dr("herb_name_tc") = ""))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("請輸入藥物英文名稱", Sub(dr) dr("herb_name_en_lt") = ""))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("請輸入藥物中文品牌", Sub(dr) dr("herb_brand_tc") = ""))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("請輸入藥物英文品牌", Sub(dr) dr("herb_brand_en") = ""))
        ' herb_type is switched on as well as zeroing the ratio, so the ratio is checked with the
        ' type on.
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("請輸入藥物濃度", Sub(dr)
                                                                                 dr("herb_type") = True
                                                                                 dr("herb_ratio") = 0
                                                                             End Sub))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("請輸入處方單位", Sub(dr) dr("herb_pres_unit_en") = ""))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("請輸入入庫單位", Sub(dr) dr("herb_stk_unit_tc") = ""))
        ' Weight and optimal stock also refuse zero, so they are tripped with 0. Safe value,
        ' minimum, cost and dispensing cost accept zero, so those cases use -1 instead.
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("淨重不是數字, 小於零或等於零", Sub(dr) dr("herb_weight") = 0))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("安全使用量不是數字或小於零", Sub(dr) dr("herb_safe_val") = -1))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("最少量不是數字或小於零", Sub(dr) dr("herb_min_stk") = -1))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("最佳量不是數字, 小於零或等於零", Sub(dr) dr("herb_max_stk") = 0))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("預設訂購價不是數字或小於零", Sub(dr) dr("herb_cost") = -1))
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("配藥價不是數字或小於零", Sub(dr) dr("herb_disp_cost") = -1))
        ' As with the ratio, herb_exp is switched on before the charge is zeroed.
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("貴價藥材的收費不是數字, 小於零或等於零", Sub(dr)
                                                                                             dr("herb_exp") = True
                                                                                             dr("herb_exp_day_cost") = 0
                                                                                         End Sub))
        ' Only the combo flag changes; the combo rows are the ones fetched for an empty herb id,
        ' and the case expects the component-weight check to refuse them.
        cases.Add(Tuple.Create(Of String, Action(Of DataRow))("複方成份的重量不是數字, 小於零或等於零", Sub(dr) dr("herb_combo") = True))

        For Each c In cases
            Dim im As New clsItemManagement("tc", 0, "lt")
            im.fetchHerb(Grid())
            im.fetchCombo(Grid(), "")
            ' H100 is not in the seed data, and False builds it as a non-combo item.
            Dim dr As DataRow = ItemManagementTests.NewItem(im, "H100", False)
            c.Item2.Invoke(dr)
            ' bSaved starts True so that Assert.False proves the call returned False.
            Dim bSaved As Boolean = True
            Assert.Equal(c.Item1, Message(Sub() bSaved = im.bInsertHerb(dr, True, "0", "克", "g", "staff")))
            Assert.False(bSaved)
        Next
        ' After every case has run, no H100 row exists, so none of the refused inserts wrote to
        ' herb.
        Assert.Equal(0, Table("SELECT * FROM herb WHERE herb_id = 'H100'").Rows.Count)
    End Sub

    ''' <summary>
    ''' Two combo rows are added from the picker. A combo item stores exactly one of them, pointing
    ''' at H001; a non-combo item stores none.
    ''' </summary>
    <Theory>
    <InlineData(True, "H001")>
    <InlineData(False, "")>
    Public Sub SaveKeepsOnlyComboRowsOfTheItemsType(ByVal combo As Boolean, ByVal stored As String)
        Dim im As New clsItemManagement("tc", 0, "lt")
        Dim picker As DataGridView = Grid()
        im.fetchHerb(Grid())
        im.fetchHerbCombo(picker)
        im.fetchCombo(Grid(), "")
        im.addCombo(0, False, picker.DataSource)
        im.addCombo(1, True, picker.DataSource)
        Assert.True(im.bInsertHerb(ItemManagementTests.NewItem(im, "H100", combo), False, "", "", "", "staff"))
        ' The component ids are joined in query order, so "" means no rows and "H001" means
        ' exactly one.
        Assert.Equal(stored, String.Join(",", Table("SELECT herbComboDtl_herb_id FROM herbComboDtl WHERE herb_id = 'H100'").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
    End Sub

    <Fact>
    Public Sub SaveThatFailsMidwayKeepsNothingAndIsLogged()
        ' The log is deleted first so the Contains check can only match text written by this save.
        Dim sLog As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "error.log")
        IO.File.Delete(sLog)
        ' A stock row for H100 at L2 exists before the item does, so the save's own insert for
        ' that pair hits the duplicate key reported in the log.
        Exec("INSERT INTO current_stock VALUES ('H100', 'L2', 5)")
        Dim im As New clsItemManagement("en", 0, "lt")
        im.fetchHerb(Grid())
        im.fetchCombo(Grid(), "")
        Dim bSaved As Boolean = True
        Assert.Equal("Save failed", Message(Sub() bSaved = im.bInsertHerb(ItemManagementTests.NewItem(im, "H100", False), False, "", "", "", "staff")))
        Assert.False(bSaved)
        ' No herb row remains, so the herb insert was undone with the rest, and the seeded stock
        ' row is still the only one.
        Assert.Equal(0, Table("SELECT * FROM herb WHERE herb_id = 'H100'").Rows.Count)
        Assert.Equal(1, Table("SELECT * FROM current_stock WHERE herb_id = 'H100'").Rows.Count)
        Assert.Contains("Duplicate entry 'H100-L2'", IO.File.ReadAllText(sLog))

        ' The second combo row takes the first one's combo_id, so the update fails after the old rows are deleted.
        im.EditMode = True
        ' H003 is the seeded combo with three component rows.
        im.HerbID = "H003"
        im.fetchCombo(Grid(), "H003")
        Dim dr As DataRow = im.drHerb("H003")
        dr("herb_name_tc") = "四物湯(新)"
        im.drCombo("H003")("combo_id") = 2
        Assert.Equal("Save failed", Message(Sub() bSaved = im.bUpdateHerb(dr, False, "", "", "", "staff")))
        Assert.False(bSaved)
        ' Both the old name and all three component rows are back, so the deletion made before the
        ' failed insert was undone as well.
        Assert.Equal("四物湯", Table("SELECT herb_name_tc FROM herb WHERE herb_id = 'H003'").Rows(0)(0))
        Assert.Equal(3, Table("SELECT * FROM herbComboDtl WHERE herb_id = 'H003'").Rows.Count)
    End Sub

End Class

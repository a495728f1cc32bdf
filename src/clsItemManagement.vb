' Manages the item catalogue behind an item-maintenance screen. It loads item, combo-detail,
' brand, function and unit data through clsDB queries built by clsSQL, lays out DataGridView
' columns and ComboBox bindings in the chosen UI language, filters the bound DataViews, and
' validates and saves an item with its combo details inside one transaction. Three clsDB fields
' are shared state: dbHerb backs the main list and the duplicate checks in validation, dbComboHerb
' backs the list of items that can be put into a combo, and dbCombo holds the combo detail rows
' that addCombo and removeCombo edit and the save methods write. The fetch methods must run before
' the filter, row-lookup and save methods, because those read the tables the fetches create.
' Errors are logged and swallowed, and most methods then return False, Nothing or a default.
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Windows.Forms
Imports DLL_SQL
Imports DLL_Others
Imports DLL_Connection
Imports DLL_Error_Log
Imports Microsoft.International.Converters.PinYinConverter

Public Class clsItemManagement
    ''' <summary>
    ''' Every Catch block in this class passes its exception here and carries on, so callers learn
    ''' of a failure only through the return value or an unchanged control.
    ''' </summary>
    Private EL As New DLL_Error_Log.clsErrorLog
    ''' <summary>
    ''' Used here only to add grid columns.
    ''' </summary>
    Private clsOther As New clsOther
    ''' <summary>
    ''' Builds the SQL text for every query in this class except the two in checkDupHerb, which are
    ''' assembled inline.
    ''' </summary>
    Private clsSQL As New clsSQL

    ''' <summary>
    ''' Result of the main item query. fetchHerb fills it, drHerb and bValidation read it, and its
    ''' connection runs the save transactions in bInsertHerb and bUpdateHerb.
    ''' </summary>
    Private dbHerb As New clsDB
    ''' <summary>
    ''' A separate copy of the same item query, so the picker grid used to build combos can carry
    ''' its own RowFilter without changing the main list.
    ''' </summary>
    Private dbComboHerb As New clsDB
    ''' <summary>
    ''' Combo detail rows of the item being edited. fetchCombo loads them; addCombo, removeCombo and
    ''' bValidation change them; the save methods write them out row by row.
    ''' </summary>
    Private dbCombo As New clsDB

    ''' <summary>
    ''' False while a new item is being created. Only then do checkDupHerb and bValidation run their
    ''' duplicate checks, because in edit mode the stored item would match its own values.
    ''' </summary>
    Private bEditMode As Boolean = False
    ''' <summary>
    ''' Owning item of the combo details being edited. addCombo stamps it on new detail rows, using
    ''' "-" when it is empty, and bUpdateHerb re-inserts the details under it.
    ''' </summary>
    Private sHerbID As String = ""
    ''' <summary>
    ''' Text colour for selected cells in the quantity column of the combo grid, applied in
    ''' fetchCombo.
    ''' </summary>
    Private cSelectForeColor As System.Drawing.Color = Color.LightSalmon

    ''' <summary>
    ''' UI language code: "tc", "sc" or "en". It picks header text, the visible language columns,
    ''' the message text and the brand column that filterHerb compares. For headers and messages,
    ''' any other value falls back to the "tc" texts.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As Integer = 0

    ''' <summary>
    ''' Chooses which English name column is shown and searched: "lt" selects herb_name_en_lt and
    ''' "py" selects herb_name_en_py. With any other value, no English name column is visible in the
    ''' grids.
    ''' </summary>
    Private msItemEngName As String

    ''' <summary>
    ''' No other member assigns these three fields, so the language, guard value and English-name
    ''' choice stay fixed for the object's lifetime.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer, ByVal psItemEngName As String)
        msLang = psLang
        miGuard = piGuard
        msItemEngName = psItemEngName
    End Sub

    ''' <summary>
    ''' Read by checkDupHerb and bValidation, so the caller sets it before either is used.
    ''' </summary>
    Public Property EditMode() As Boolean
        Get
            Return bEditMode
        End Get
        Set(ByVal pb As Boolean)
            bEditMode = pb
        End Set
    End Property

    ''' <summary>
    ''' Must hold the owning item id before addCombo or bUpdateHerb is called, because both read the
    ''' backing field for the owner of detail rows.
    ''' </summary>
    Public Property HerbID() As String
        Get
            Return sHerbID
        End Get
        Set(ByVal psHerbID As String)
            sHerbID = psHerbID
        End Set
    End Property


    ''' <summary>
    ''' Passes excludedHerbId through to the query unchanged. It returns Nothing after logging a
    ''' failure, so callers must test for Nothing before using the table.
    ''' </summary>
    Public Function fetchHerbBrand(Optional ByVal excludedHerbId As String = "") As System.Data.DataTable
        Try
            Return New clsDB(clsSQL.fetchHerbBrand(excludedHerbId)).DataTable
        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function

#Region "Herb"

    ''' <summary>
    ''' Reloads dbHerb, rebuilds the main grid's columns and finally binds the grid to
    ''' dbHerb.DataView. Most field columns get an empty header and pass False where the displayed
    ''' ones pass True. The displayed set is the id, one Chinese name, at most one English name, the
    ''' type, one brand, the barcode and the function.
    ''' </summary>
    Public Sub fetchHerb(ByVal pgrd As DataGridView)
        Try
            dbHerb = New clsDB(clsSQL.fetchHerb())
            ' The grid is unbound before the columns are added, so the complete column set is in
            ' place when the view is attached at the end.
            pgrd.DataSource = Nothing

            Dim aHead(,) As String = {{"編號", "编号", "Item ID"}, _
                                    {"名稱(中)", "名称(中)", "Chi. Name"}, _
                                    {"名稱(英)", "名称(英)", "Eng. Name"}, _
                                    {"品牌", "品牌", "Brand"}, _
                                    {"條碼", "条码", "Barcode"}, _
                                    {"功能", "功能", "Function"}}

            ' The Integer literals convert to Boolean (1 becomes True, 0 becomes False). Row ivar
            ' is a one-hot mask, so exactly one of the three brand columns is flagged. For
            ' example, "sc" gives ivar 1, and only herb_brand_sc shows.
            Dim bShowHead(,) As Boolean = {{1, 0, 0}, _
                                            {0, 1, 0}, _
                                            {0, 0, 1}}

            ' Column index into aHead. It stays 0, the traditional Chinese headers, when msLang
            ' matches none of the cases.
            Dim ivar As Integer = 0
            Select Case msLang
                Case "tc"
                    ivar = 0
                Case "sc"
                    ivar = 1
                Case "en"
                    ivar = 2
            End Select

            clsOther.addColumn(pgrd, aHead(0, ivar), "herb_id", 70, 0, True, True)

            ' The traditional Chinese name is flagged for every language except "sc", so "en"
            ' users still see a Chinese name beside the English one.
            clsOther.addColumn(pgrd, aHead(1, ivar), "herb_name_tc", 100, 0, msLang <> "sc", True)
            clsOther.addColumn(pgrd, aHead(1, ivar), "herb_name_sc", 100, 0, msLang = "sc", True)
            ' Both English name columns are bound, but only the one named by msItemEngName is
            ' flagged.
            clsOther.addColumn(pgrd, aHead(2, ivar), "herb_name_en_lt", 145, 0, Me.msItemEngName = "lt", True)
            clsOther.addColumn(pgrd, aHead(2, ivar), "herb_name_en_py", 145, 0, Me.msItemEngName = "py", True)

            clsOther.addColumn(pgrd, "", "herb_pinyin", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_raw_herb", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_stk_no", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_type", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "type", 30, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleCenter)

            clsOther.addColumn(pgrd, aHead(3, ivar), "herb_brand_tc", 30, 0, bShowHead(ivar, 0), True)
            clsOther.addColumn(pgrd, aHead(3, ivar), "herb_brand_sc", 30, 0, bShowHead(ivar, 1), True)
            clsOther.addColumn(pgrd, aHead(3, ivar), "herb_brand_en", 30, 0, bShowHead(ivar, 2), True)

            clsOther.addColumn(pgrd, aHead(4, ivar), "herb_barcode", 140, 0, True, True)
            clsOther.addColumn(pgrd, "", "func_id", 0, 0, False, True)
            clsOther.addColumn(pgrd, aHead(5, ivar), "func_name", 150, 0, True, True)
            clsOther.addColumn(pgrd, "", "herb_combo", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_ratio", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_remark", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_pres_unit_tc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_pres_unit_sc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_pres_unit_en", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_stk_unit_tc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_stk_unit_sc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_stk_unit_en", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_weight", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_def_val", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_safe_val", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_min_stk", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_max_stk", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_last_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_disp_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_exp_max_unit", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_exp_unit_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_exp", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_exp_day_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_tax_excluded", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_status", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_regcode", 0, 0, False, True)

            pgrd.DataSource = dbHerb.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the picker grid from which items are added to a combo, using the separate item copy
    ''' in dbComboHerb. Unlike fetchHerb, the name columns follow the same one-hot mask as the
    ''' brands, so "en" shows only an English name, and that name still depends on msItemEngName.
    ''' </summary>
    Public Sub fetchHerbCombo(ByVal pgrd As DataGridView)
        Try
            dbComboHerb = New clsDB(clsSQL.fetchHerb())
            pgrd.DataSource = Nothing

            Dim aHead(,) As String = {{"編號", "编号", "Item ID"}, _
                                    {"名稱", "名称", "Name"}, _
                                    {"品牌", "品牌", "Brand"}, _
                                    {"條碼", "条码", "Barcode"}, _
                                    {"功能", "功能", "Function"}}

            Dim bShowHead(,) As Boolean = {{1, 0, 0}, _
                                            {0, 1, 0}, _
                                            {0, 0, 1}}

            Dim ivar As Integer = 0
            Select Case msLang
                Case "tc"
                    ivar = 0
                Case "sc"
                    ivar = 1
                Case "en"
                    ivar = 2
            End Select

            clsOther.addColumn(pgrd, aHead(0, ivar), "herb_id", 70, 0, True, True)

            clsOther.addColumn(pgrd, aHead(1, ivar), "herb_name_tc", 100, 0, bShowHead(ivar, 0), True)
            clsOther.addColumn(pgrd, aHead(1, ivar), "herb_name_sc", 100, 0, bShowHead(ivar, 1), True)
            clsOther.addColumn(pgrd, aHead(1, ivar), "herb_name_en_lt", 100, 0, bShowHead(ivar, 2) And msItemEngName = "lt", True)
            clsOther.addColumn(pgrd, aHead(1, ivar), "herb_name_en_py", 100, 0, bShowHead(ivar, 2) And msItemEngName = "py", True)

            clsOther.addColumn(pgrd, "", "herb_pinyin", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_stk_no", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_type", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "type", 30, 0, True, True, 1, Nothing, DataGridViewContentAlignment.MiddleCenter)

            clsOther.addColumn(pgrd, aHead(2, ivar), "herb_brand_tc", 30, 0, bShowHead(ivar, 0), True)
            clsOther.addColumn(pgrd, aHead(2, ivar), "herb_brand_sc", 30, 0, bShowHead(ivar, 1), True)
            clsOther.addColumn(pgrd, aHead(2, ivar), "herb_brand_en", 30, 0, bShowHead(ivar, 2), True)

            clsOther.addColumn(pgrd, aHead(3, ivar), "herb_barcode", 130, 0, True, True)
            clsOther.addColumn(pgrd, "", "func_id", 0, 0, False, True)
            clsOther.addColumn(pgrd, aHead(4, ivar), "func_name", 150, 0, True, True)
            clsOther.addColumn(pgrd, "", "herb_combo", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_ratio", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_remark", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_pres_unit_tc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_pres_unit_sc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_pres_unit_en", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_stk_unit_tc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_stk_unit_sc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_stk_unit_en", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_weight", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_def_val", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_safe_val", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_min_stk", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_max_stk", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_last_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_disp_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_exp_max_unit", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_exp_unit_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_exp", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_exp_day_cost", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_tax_excluded", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herb_status", 0, 0, False, True)

            ' Lists only rows whose herb_type and herb_combo are both false. filterHerb and
            ' filterComboHerb later copy the herb_combo part of this filter out with a regex
            ' expecting "herb_combo = true|false" with single spaces, so that spelling must be
            ' kept here.
            dbComboHerb.DataView.RowFilter = "herb_type = false AND herb_combo = false"
            pgrd.DataSource = dbComboHerb.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Re-runs the queries behind both item tables through clsDB.updateDataSet. It relies on
    ''' fetchHerb and fetchHerbCombo having created those tables first.
    ''' </summary>
    Public Sub reloadHerb()
        'Reload DataView of DB of Herb 
        dbHerb.updateDataSet()
        dbComboHerb.updateDataSet()
    End Sub

#End Region

#Region "HerbCombo"

    ''' <summary>
    ''' Loads the combo detail rows of psHerbID into dbCombo and lays out the detail grid. The
    ''' grid's unit columns each offer a list of prescription units. The lists are three parallel
    ''' arrays, one per language, in which the same index names the same unit.
    ''' </summary>
    Public Sub fetchCombo(ByVal pgrd As DataGridView, ByVal psHerbID As String, Optional ByVal pbType As Boolean = False)
        Dim alPresUnit1 As New ArrayList
        Dim alPresUnit2 As New ArrayList
        Dim alPresUnit3 As New ArrayList

        Dim aPresUnit1() As String = Nothing
        Dim aPresUnit2() As String = Nothing
        Dim aPresUnit3() As String = Nothing

        Try
            Dim dbTemp As New clsDB(clsSQL.fetchHerbPresUnit())
            ' The three fixed units go first in each language list, in the same order that
            ' refreshUnit places at the top of its combo boxes.
            alPresUnit1.Add("克(濃)")
            alPresUnit1.Add("克")
            alPresUnit1.Add("錢")

            alPresUnit2.Add("克(浓)")
            alPresUnit2.Add("克")
            alPresUnit2.Add("钱")

            alPresUnit3.Add("g(Conc.)")
            alPresUnit3.Add("g")
            alPresUnit3.Add("qian")

            ' The fixed units are removed from the queried rows so they are not listed twice. Only
            ' the first matching row of each is deleted, and deleted rows drop out of
            ' dbTemp.DataView, which the loop below reads.
            If dbTemp.DataTable.Select("herb_pres_unit_tc = '克(濃)'").Length > 0 Then
                dbTemp.DataTable.Select("herb_pres_unit_tc = '克(濃)'")(0).Delete()
            End If

            If dbTemp.DataTable.Select("herb_pres_unit_tc = '克'").Length > 0 Then
                dbTemp.DataTable.Select("herb_pres_unit_tc = '克'")(0).Delete()
            End If

            If dbTemp.DataTable.Select("herb_pres_unit_tc = '錢'").Length > 0 Then
                dbTemp.DataTable.Select("herb_pres_unit_tc = '錢'")(0).Delete()
            End If

            ' Appends the remaining queried units in view order and trims each value. The three
            ' lists stay aligned because each pass adds to all three.
            For ivar As Integer = 0 To dbTemp.DataView.Count - 1
                alPresUnit1.Add(dbTemp.DataView.Item(ivar).Item("herb_pres_unit_tc").ToString.Trim)
                alPresUnit2.Add(dbTemp.DataView.Item(ivar).Item("herb_pres_unit_sc").ToString.Trim)
                alPresUnit3.Add(dbTemp.DataView.Item(ivar).Item("herb_pres_unit_en").ToString.Trim)
            Next

            ' The ArrayLists are copied into String arrays for the unit columns. For example, two
            ' remaining queried units give five elements per array: the three fixed units, then
            ' the two rows.
            ReDim aPresUnit1(0 To alPresUnit1.Count - 1)
            ReDim aPresUnit2(0 To alPresUnit2.Count - 1)
            ReDim aPresUnit3(0 To alPresUnit3.Count - 1)
            For ivar As Integer = 0 To alPresUnit1.Count - 1
                aPresUnit1(ivar) = alPresUnit1(ivar)
                aPresUnit2(ivar) = alPresUnit2(ivar)
                aPresUnit3(ivar) = alPresUnit3(ivar)
            Next

            ' Single quotes in the id are doubled before it reaches the query text.
            dbCombo = New clsDB(clsSQL.fetchHerbCombeDetail(psHerbID.Replace("'", "''")))
            pgrd.DataSource = Nothing

            Dim aHead(,) As String = {{"編號", "编号", "Item ID"}, _
                                      {"名稱", "名称", "Name"}, _
                                      {"品牌", "品牌", "Brand"}, _
                                      {"數量", "数量", "Qty."}}

            Dim bShowHead(,) As Boolean = {{1, 0, 0}, _
                                           {0, 1, 0}, _
                                           {0, 0, 1}}

            ' Same language-to-column mapping as in fetchHerb, with unknown languages falling back
            ' to index 0.
            Dim iAtDtlSelectedLang As Integer = 0
            Select Case msLang
                Case "tc"
                    iAtDtlSelectedLang = 0
                Case "sc"
                    iAtDtlSelectedLang = 1
                Case "en"
                    iAtDtlSelectedLang = 2
            End Select

            clsOther.addColumn(pgrd, "", "herb_id", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "combo_id", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herbComboDtl_type", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herbComboDtl_combo_amt", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herbComboDtl_combo_unit_tc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herbComboDtl_combo_unit_sc", 0, 0, False, True)
            clsOther.addColumn(pgrd, "", "herbComboDtl_combo_unit_en", 0, 0, False, True)

            'herb_id
            clsOther.addColumn(pgrd, aHead(0, iAtDtlSelectedLang), "herbComboDtl_herb_id", 80, 0, True, True)
            clsOther.addColumn(pgrd, aHead(1, iAtDtlSelectedLang), "herbComboDtl_herb_name_tc", 120, 0, bShowHead(iAtDtlSelectedLang, 0), True)
            clsOther.addColumn(pgrd, aHead(1, iAtDtlSelectedLang), "herbComboDtl_herb_name_sc", 120, 0, bShowHead(iAtDtlSelectedLang, 1), True)
            clsOther.addColumn(pgrd, aHead(1, iAtDtlSelectedLang), "herbComboDtl_herb_name_en_lt", 120, 0, bShowHead(iAtDtlSelectedLang, 2) And msItemEngName = "lt", True)
            clsOther.addColumn(pgrd, aHead(1, iAtDtlSelectedLang), "herbComboDtl_herb_name_en_py", 120, 0, bShowHead(iAtDtlSelectedLang, 2) And msItemEngName = "py", True)

            clsOther.addColumn(pgrd, "", "herbComboDtl_herb_pinyin", 0, 0, False, True)

            clsOther.addColumn(pgrd, aHead(2, iAtDtlSelectedLang), "herbComboDtl_herb_brand_tc", 65, 0, bShowHead(iAtDtlSelectedLang, 0), True)
            clsOther.addColumn(pgrd, aHead(2, iAtDtlSelectedLang), "herbComboDtl_herb_brand_sc", 65, 0, bShowHead(iAtDtlSelectedLang, 1), True)
            clsOther.addColumn(pgrd, aHead(2, iAtDtlSelectedLang), "herbComboDtl_herb_brand_en", 65, 0, bShowHead(iAtDtlSelectedLang, 2), True)

            ' The quantity column is formatted as "0.0" and right-aligned.
            clsOther.addColumn(pgrd, aHead(3, iAtDtlSelectedLang), "herbComboDtl_herb_amt", 65, 0, True, False, , "0.0", DataGridViewContentAlignment.MiddleRight)

            ' Each language's unit column gets its own array of choices, and only the column for
            ' the UI language is flagged.
            clsOther.addColumn(pgrd, "", "herbComboDtl_herb_unit_tc", 35, 3, bShowHead(iAtDtlSelectedLang, 0), False, , , , aPresUnit1)
            clsOther.addColumn(pgrd, "", "herbComboDtl_herb_unit_sc", 35, 3, bShowHead(iAtDtlSelectedLang, 1), False, , , , aPresUnit2)
            clsOther.addColumn(pgrd, "", "herbComboDtl_herb_unit_en", 35, 3, bShowHead(iAtDtlSelectedLang, 2), False, , , , aPresUnit3)

            ' The quantity column is found by DataPropertyName rather than by position, so this
            ' still works if the column order above changes. It gets a bold font and
            ' cSelectForeColor as its selected-text colour.
            For ivar As Integer = 0 To pgrd.ColumnCount - 1
                With pgrd
                    If .Columns(ivar).DataPropertyName = "herbComboDtl_herb_amt" Then
                        .Columns(ivar).DefaultCellStyle.Font = New Font(pgrd.Font.FontFamily, pgrd.Font.Size, FontStyle.Bold)
                        .Columns(ivar).DefaultCellStyle.SelectionForeColor = Me.cSelectForeColor
                    End If
                End With
            Next

            pgrd.DataSource = dbCombo.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Binds a Chinese-brand ComboBox and an English-brand ComboBox to one DataView of all brands,
    ''' with an extra first row. Both controls use the same data source, so they share one position
    ''' through the form's BindingContext. Choosing a brand in one box therefore selects the same
    ''' row, in the other language, in the other box.
    ''' </summary>
    Public Sub refreshBrand(ByVal pCmbBrandChi As System.Windows.Forms.ComboBox, ByVal pCmbBrandEng As System.Windows.Forms.ComboBox)
        Dim dv As New DataView 'use as temp data storage
        Try
            dv = New clsDB(clsSQL.fetchBrandAllLang()).DataView

            ' A row with fixed values in each language is inserted at position 0 of the underlying
            ' table, ahead of the queried brands.
            Dim dr As DataRow = dv.Table.NewRow
            dr("herb_brand_tc") = "garleren"
            dr("herb_brand_sc") = "alrorio"
            dr("herb_brand_en") = "Cylara's"
            dv.Table.Rows.InsertAt(dr, 0)

            ' DataSource is cleared before Items.Clear, because a ComboBox's Items collection
            ' cannot be changed while the box is data-bound.
            pCmbBrandChi.DataSource = Nothing
            pCmbBrandEng.DataSource = Nothing

            pCmbBrandChi.Items.Clear()
            pCmbBrandEng.Items.Clear()

            ' Simplified Chinese brand names are used only for "sc"; every other language shows
            ' the traditional ones.
            If msLang = "sc" Then
                pCmbBrandChi.DisplayMember = "herb_brand_sc"
                pCmbBrandChi.ValueMember = "herb_brand_sc"
            Else
                pCmbBrandChi.DisplayMember = "herb_brand_tc"
                pCmbBrandChi.ValueMember = "herb_brand_tc"
            End If
            pCmbBrandChi.DataSource = dv

            pCmbBrandEng.DisplayMember = "herb_brand_en"
            pCmbBrandEng.ValueMember = "herb_brand_en"
            pCmbBrandEng.DataSource = dv

            ' Both boxes start on the first row, which is the inserted one when the view is
            ' unsorted.
            If dv.Count > 0 Then
                pCmbBrandChi.SelectedIndex = 0
                pCmbBrandEng.SelectedIndex = 0
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills a search ComboBox with plain strings: an "All" entry in the UI language first, then
    ''' each value of the herb_brand column. filterHerb treats the two "All" texts as no brand
    ''' filter. Otherwise it compares the chosen text with the brand column of msLang.
    ''' </summary>
    Public Sub refreshSearchBrand(ByVal pcmb As ComboBox)
        Dim dbBrand As New clsDB

        Try
            ' The brands are listed in the UI language, the one whose column filterHerb compares.
            dbBrand = New clsDB(clsSQL.fetchBrand(False, msLang))

            pcmb.Items.Clear()

            ' No "All" entry is added for a language outside the three cases, so index 0 is then
            ' the first brand. If there are also no brands, setting SelectedIndex to 0 throws, and
            ' the error is logged.
            Select Case msLang
                Case "tc"
                    pcmb.Items.Add("全部")
                Case "sc"
                    pcmb.Items.Add("全部")
                Case "en"
                    pcmb.Items.Add("All")
            End Select

            For i As Integer = 0 To dbBrand.DataView.Count - 1
                pcmb.Items.Add(dbBrand.DataView.Item(i).Item("herb_brand").ToString)
            Next

            pcmb.SelectedIndex = 0
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Asks the database, not the loaded table, whether a new item clashes with a stored one. A
    ''' match needs the name (traditional or simplified Chinese, or English lt) or, when given, the
    ''' barcode to equal a stored value, and a brand in any language to match as well. It always
    ''' returns False in edit mode. Example: Chinese name "A" with English brand "B" matches a
    ''' stored row with herb_name_sc "A" and herb_brand_en "B".
    ''' </summary>
    Public Function checkDupHerb(ByVal herb_chi_name As String, ByVal herb_eng_name As String, ByVal herb_chi_brand As String, _
                                 ByVal herb_eng_brand As String, ByVal herb_barcode As String) As Boolean

        If Not Me.EditMode Then
            Dim dbChk As New clsDB

            If herb_barcode = "" Then
                dbChk = New clsDB("select * from herb where (herb_name_tc = '" & herb_chi_name.Replace("'", "''") & "' or herb_name_sc = '" & herb_chi_name.Replace("'", "''") & "' or herb_name_en_lt = '" & herb_eng_name.Trim.Replace("'", "''") & "') and (herb_brand_tc = '" & herb_chi_brand.Replace("'", "''") & "' or herb_brand_sc = '" & herb_chi_brand.Replace("'", "''") & "' or herb_brand_en = '" & herb_eng_brand.Trim.Replace("'", "''") & "') ")
            Else
                dbChk = New clsDB("select * from herb where (herb_name_tc = '" & herb_chi_name.Replace("'", "''") & "' or herb_name_sc = '" & herb_chi_name.Replace("'", "''") & "' or herb_name_en_lt = '" & herb_eng_name.Trim.Replace("'", "''") & "' or herb_barcode = '" & herb_barcode.Replace("'", "''") & "') and (herb_brand_tc = '" & herb_chi_brand.Replace("'", "''") & "' or herb_brand_sc = '" & herb_chi_brand.Replace("'", "''") & "' or herb_brand_en = '" & herb_eng_brand.Trim.Replace("'", "''") & "') ")
            End If

            If dbChk.DataTable.Rows.Count > 0 Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Binds a ComboBox to the function list, displaying func_name and returning func_id. For a
    ''' search box it first inserts an "All" row with func_id 0, which filterHerb reads as no
    ''' function filter.
    ''' </summary>
    Public Sub refreshFunction(ByVal pcmb As ComboBox, ByVal pbSearch As Boolean)
        Dim dbFunction As New clsDB
        Dim drFunction As DataRow = Nothing

        Try
            dbFunction = New clsDB(clsSQL.fetchFunction())

            pcmb.DataSource = Nothing

            If pbSearch Then
                With dbFunction.DataTable
                    drFunction = .NewRow
                    drFunction.Item("func_id") = 0
                    Select Case msLang
                        Case "tc"
                            drFunction.Item("func_name") = "全部"
                        Case "sc"
                            drFunction.Item("func_name") = "全部"
                        Case "en"
                            drFunction.Item("func_name") = "All"
                    End Select
                    .Rows.InsertAt(drFunction, 0)
                End With
            End If

            pcmb.DisplayMember = "func_name"
            pcmb.ValueMember = "func_id"

            pcmb.DataSource = dbFunction.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Binds a Chinese unit ComboBox and an English unit ComboBox to one view of the units for
    ''' type, after placing three fixed units at the top. Each insert goes to position 0, so the
    ''' last one inserted comes first: the order ends as 克(濃), 克, 錢, then the queried units. Unlike
    ''' fetchCombo, queried rows equal to these units are not removed.
    ''' </summary>
    Public Sub refreshUnit(ByVal pCmbUnitChi As System.Windows.Forms.ComboBox, ByVal pCmbUnitEng As System.Windows.Forms.ComboBox, _
                           ByVal type As String)
        Dim dbUnit As New clsDB
        Try
            dbUnit = New clsDB(clsSQL.fetchHerbUnitByType(type))
            Dim dr As DataRow = dbUnit.DataTable.NewRow
            dr("herb_unit_tc") = "錢"
            dr("herb_unit_sc") = "钱"
            dr("herb_unit_en") = "qian"
            dbUnit.DataTable.Rows.InsertAt(dr, 0)
            dr = dbUnit.DataTable.NewRow
            dr("herb_unit_tc") = "克"
            dr("herb_unit_sc") = "克"
            dr("herb_unit_en") = "g"
            dbUnit.DataTable.Rows.InsertAt(dr, 0)
            dr = dbUnit.DataTable.NewRow
            dr("herb_unit_tc") = "克(濃)"
            dr("herb_unit_sc") = "克(浓)"
            dr("herb_unit_en") = "g(Conc.)"
            dbUnit.DataTable.Rows.InsertAt(dr, 0)

            ' Unbinding comes before Items.Clear, for the same reason as in refreshBrand.
            pCmbUnitChi.DataSource = Nothing
            pCmbUnitEng.DataSource = Nothing

            pCmbUnitChi.Items.Clear()
            pCmbUnitEng.Items.Clear()

            If msLang = "sc" Then
                pCmbUnitChi.DisplayMember = "herb_unit_sc"
                pCmbUnitChi.ValueMember = "herb_unit_sc"
            Else
                pCmbUnitChi.DisplayMember = "herb_unit_tc"
                pCmbUnitChi.ValueMember = "herb_unit_tc"
            End If
            ' Both boxes share dbUnit.DataView, so their selections move together as in
            ' refreshBrand.
            pCmbUnitChi.DataSource = dbUnit.DataView

            pCmbUnitEng.DisplayMember = "herb_unit_en"
            pCmbUnitEng.ValueMember = "herb_unit_en"
            pCmbUnitEng.DataSource = dbUnit.DataView

            If dbUnit.DataView.Count > 0 Then
                pCmbUnitChi.SelectedIndex = 0
                pCmbUnitEng.SelectedIndex = 0
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Passes both arguments through to the query. It returns Nothing after logging a failure, so
    ''' callers must test for Nothing.
    ''' </summary>
    Public Function fetchHerbUnit(ByVal type As String, Optional ByVal excludedHerbId As String = "") As System.Data.DataTable
        Try
            Return New clsDB(clsSQL.fetchHerbUnit(type, excludedHerbId)).DataTable
        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function

#Region "Filter"

    ''' <summary>
    ''' Rebuilds the RowFilter of pdv from the search inputs, joining the parts with AND. The
    ''' keyword part is always present: it matches an exact id, pinyin or barcode, or a substring of
    ''' the UI-language Chinese name or of the English name chosen by msItemEngName. Example for
    ''' "tc" and "lt" with brand "B", function 3 and keyword "x": herb_brand_tc = 'B' AND func_id =
    ''' 3 AND (herb_id = 'x' OR herb_name_tc LIKE '%x%' OR herb_name_en_lt LIKE '%x%' OR herb_pinyin
    ''' = 'x' OR herb_barcode = 'x').
    ''' </summary>
    Public Sub filterHerb(ByVal psBrand As String, ByVal psFuncID As String, ByVal psKeyWord As String, _
                          ByVal pdv As DataView, _
                          Optional ByVal pbHerbType As Boolean = False, _
                          Optional ByVal pbHerbMode As Boolean = False)
        Dim aFilter As New ArrayList
        Dim sFilter As String = ""

        Try
            'filter condition 1: BRAND
            psKeyWord = psKeyWord.Trim.Replace("'", "''")
            ' The "All" texts added by refreshSearchBrand skip the brand condition.
            If Not psBrand = "全部" And Not psBrand = "All" Then
                aFilter.Add("herb_brand_" & msLang & " = '" & psBrand.Replace("'", "''") & "'")
            End If

            'filter condition 2: FUNCTION
            If Not psFuncID = 0 Then
                ' Reached only for a non-zero id, because 0 is the "All" row from refreshFunction.
                ' The id is pasted in unquoted, as a number.
                aFilter.Add("func_id = " & psFuncID & "")
            End If

            'filter condition 3: KEYWORD
            sFilter = "(herb_id = '" & psKeyWord & "' OR herb_name_" & IIf(Me.msLang = "sc", "sc", "tc") & " LIKE '%" & psKeyWord & "%' OR herb_name_en_" & Me.msItemEngName & " LIKE '%" & psKeyWord & "%' OR "
            sFilter = sFilter & "herb_pinyin = '" & psKeyWord & "' OR herb_barcode = '" & psKeyWord & "')"

            aFilter.Add(sFilter)


            '儲存herb_type於combo表, 當作combo的哪項藥物是中藥或非中藥
            If pbHerbMode Then
                ' A Boolean concatenates as "True" or "False", which a DataView expression accepts
                ' as a literal.
                aFilter.Add("herb_type = " & pbHerbType & "")
                ' The herb_combo clause set by fetchHerbCombo would be lost when RowFilter is
                ' replaced below, so it is copied out of the current filter first. For example,
                ' "herb_type = false AND herb_combo = false" contributes "herb_combo = false".
                If pdv.RowFilter.LastIndexOf("herb_combo") > -1 Then
                    aFilter.Add(Regex.Match(pdv.RowFilter, "herb_combo = (true|false)", RegexOptions.IgnoreCase).Value)
                End If
            End If

            ' The parts are joined with AND; the keyword part always keeps the list non-empty.
            pdv.RowFilter = Join(aFilter.ToArray, " AND ")

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Shows only the combo detail rows whose herbComboDtl_type equals pbHerbType, replacing any
    ''' earlier filter.
    ''' </summary>
    Public Sub filterCombo(ByVal pbHerbType As Boolean, ByVal pdv As DataView)
        Try
            pdv.RowFilter = "herbComboDtl_type = " & pbHerbType
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Switches the picker view between item types while keeping its herb_combo clause, as
    ''' filterHerb does in herb mode but without search conditions. For example, True after
    ''' fetchHerbCombo gives "herb_type = True AND herb_combo = false".
    ''' </summary>
    Public Sub filterComboHerb(ByVal pbHerbType As Boolean, ByVal pdv As DataView)
        Dim aFilter As New ArrayList

        Try
            aFilter.Add("herb_type = " & pbHerbType & "")
            If pdv.RowFilter.LastIndexOf("herb_combo") > -1 Then
                aFilter.Add(Regex.Match(pdv.RowFilter, "herb_combo = (true|false)", RegexOptions.IgnoreCase).Value)
            End If

            pdv.RowFilter = Join(aFilter.ToArray, " AND ")
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

#End Region

#Region "FetchPinyin"

    ''' <summary>
    ''' CChar takes the first character of psItem. The method returns that character's stroke count
    ''' from the PinYinConverter ChineseChar type, or 1 when it is not a character ChineseChar knows
    ''' or when an error is logged.
    ''' </summary>
    Public Function iItemStroke(ByVal psItem As String) As Integer
        Dim cItem As ChineseChar = Nothing

        Try
            If ChineseChar.IsValidChar(CChar(psItem)) Then
                cItem = New ChineseChar(CChar(psItem))
                Return cItem.StrokeNumber
            Else
                Return 1
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return 1
        End Try

    End Function

    ''' <summary>
    ''' Builds initials: for each Chinese character, the first letter of its first listed reading,
    ''' skipping all other characters. ChineseChar readings are uppercase with a trailing tone
    ''' digit, so readings "REN2" and "SHEN1" give "RS". For a character with several readings, only
    ''' the first counts.
    ''' </summary>
    Public Function sItemPinyin(ByVal psItem As String) As String
        Dim cItem As ChineseChar = Nothing
        Dim acItem() As Char = psItem.ToCharArray
        Dim sPinyin As String = ""

        Try
            For i As Integer = 0 To acItem.Length - 1
                If ChineseChar.IsValidChar(acItem(i)) Then
                    cItem = New ChineseChar(acItem(i))
                    sPinyin = sPinyin & cItem.Pinyins(0).Substring(0, 1)
                End If
            Next

            Return sPinyin
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same walk as sItemPinyin, but it keeps each whole first reading minus its last character,
    ''' the tone digit, and joins them with spaces. For example, "REN2" and "SHEN1" give "REN SHEN";
    ''' Trim removes the trailing space, and non-Chinese characters are dropped.
    ''' </summary>
    Public Function sItemFullPinyin(ByVal psItem As String) As String
        Dim cItem As ChineseChar = Nothing
        Dim acItem() As Char = psItem.ToCharArray
        Dim sPinyin As String = ""

        Try
            For i As Integer = 0 To acItem.Length - 1
                If ChineseChar.IsValidChar(acItem(i)) Then
                    cItem = New ChineseChar(acItem(i))
                    sPinyin = sPinyin & cItem.Pinyins(0).Substring(0, cItem.Pinyins(0).Length - 1) & " "
                End If
            Next

            Return sPinyin.Trim

        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function

#End Region

#Region "Combo Function"

    ''' <summary>
    ''' Copies row piRowIndex of the picker view pdv into dbCombo as a new detail row of type
    ''' pbType, with quantity 1.0 and the item's prescription unit as its unit. An item may appear
    ''' only once per type; a second add shows a warning in the UI language instead. The check uses
    ''' DataTable.Select, which skips deleted rows, so an item removed earlier can be added again.
    ''' </summary>
    Public Sub addCombo(ByVal piRowIndex As Int32, ByVal pbType As Boolean, ByVal pdv As DataView)
        Dim sHerbID As String = ""

        Try
            If dbCombo.DataTable.Select("herbComboDtl_herb_id = '" & pdv.Item(piRowIndex).Item("herb_id").ToString & "' AND herbComboDtl_type = " & pbType & "").Length = 0 Then
                With dbCombo.DataView
                    ' The local variable shadows the field, and the value comes from the HerbID
                    ' field. A new item with no id yet gets "-" as its owner, and sMaxComboID
                    ' numbers its rows under that same value.
                    sHerbID = IIf(Me.sHerbID = "", "-", Me.sHerbID)

                    ' AddNew places the new row at the end of the view, which is why each
                    ' assignment below addresses .Count - 1. EndEdit then commits the row into the
                    ' table.
                    .AddNew.BeginEdit()
                    .Item(.Count - 1).Item("herb_id") = sHerbID
                    .Item(.Count - 1).Item("herbComboDtl_type") = pbType
                    .Item(.Count - 1).Item("herbComboDtl_herb_id") = pdv.Item(piRowIndex).Item("herb_id").ToString
                    ' combo_id is one more than the highest combo_id already stored for this
                    ' owner, so it is 3 after rows 1 and 2.
                    .Item(.Count - 1).Item("combo_id") = sMaxComboID(dbCombo.DataTable, sHerbID)
                    .Item(.Count - 1).Item("herbComboDtl_herb_name_tc") = pdv.Item(piRowIndex).Item("herb_name_tc").ToString
                    .Item(.Count - 1).Item("herbComboDtl_herb_name_sc") = pdv.Item(piRowIndex).Item("herb_name_sc").ToString
                    .Item(.Count - 1).Item("herbComboDtl_herb_name_en_lt") = pdv.Item(piRowIndex).Item("herb_name_en_lt").ToString
                    .Item(.Count - 1).Item("herbComboDtl_herb_name_en_py") = pdv.Item(piRowIndex).Item("herb_name_en_py").ToString
                    .Item(.Count - 1).Item("herbComboDtl_herb_pinyin") = pdv.Item(piRowIndex).Item("herb_pinyin").ToString
                    .Item(.Count - 1).Item("herbComboDtl_herb_brand_tc") = pdv.Item(piRowIndex).Item("herb_brand_tc").ToString
                    .Item(.Count - 1).Item("herbComboDtl_herb_brand_sc") = pdv.Item(piRowIndex).Item("herb_brand_sc").ToString
                    .Item(.Count - 1).Item("herbComboDtl_herb_brand_en") = pdv.Item(piRowIndex).Item("herb_brand_en").ToString

                    .Item(.Count - 1).Item("herbComboDtl_herb_amt") = "1.0"
                    .Item(.Count - 1).Item("herbComboDtl_herb_unit_tc") = pdv.Item(piRowIndex).Item("herb_pres_unit_tc").ToString
                    .Item(.Count - 1).Item("herbComboDtl_herb_unit_sc") = pdv.Item(piRowIndex).Item("herb_pres_unit_sc").ToString
                    .Item(.Count - 1).Item("herbComboDtl_herb_unit_en") = pdv.Item(piRowIndex).Item("herb_pres_unit_en").ToString

                    .Item(.Count - 1).EndEdit()
                End With
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("不可重複加入藥物", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("不可重复加入药物", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Duplicated item cannot be added", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("不可重複加入藥物", MsgBoxStyle.Exclamation, "提示")
                End Select
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Deletes rows of dbCombo.DataView; piRowIndex is a position in the view as currently filtered
    ''' and is ignored in remove-all mode. Remove-all walks backwards because each Delete drops the
    ''' row from the view and shifts later positions down. A forward loop would run past the
    ''' shrinking end.
    ''' </summary>
    Public Sub removeCombo(ByVal piRowIndex As Int32, ByVal pbRemoveAll As Boolean)

        Try
            If pbRemoveAll Then
                For i As Integer = dbCombo.DataView.Count - 1 To 0 Step -1
                    dbCombo.DataView.Delete(i)
                Next
            Else
                dbCombo.DataView.Delete(piRowIndex)
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

    End Sub

#End Region

#Region "Checking"

    ''' <summary>
    ''' Returns True when psNumber parses as a Double and is greater than zero. Otherwise it shows a
    ''' message in the UI language and returns False. For example, "2.5" gives True, while "0", "-1"
    ''' and "abc" give False.
    ''' </summary>
    Public Function bInvalidNumber(ByVal psNumber As String) As Boolean

        Try
            Dim aVar As Double = 0
            If Double.TryParse(psNumber, aVar) AndAlso CDbl(psNumber) > 0 Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("輸入資料不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("输入资料不是数字, 小于零或等于零", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Input is not numeric, cannot be smaller than or equal to zero", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("輸入資料不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

#End Region

#Region "DataRow"

    ''' <summary>
    ''' Finds the item with this id in dbHerb's full table, ignoring any grid filter. When none
    ''' matches, or on error, it returns a row from NewRow, which is not added to the table, so
    ''' callers still get the full column set.
    ''' </summary>
    Public Function drHerb(ByVal psHerbID As String) As DataRow
        Dim adr() As DataRow = Nothing

        Try
            adr = dbHerb.DataTable.Select("herb_id = '" & psHerbID.Replace("'", "''") & "'")
            If adr.Length > 0 Then
                Return adr(0)
            Else
                Return dbHerb.DataTable.NewRow
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return dbHerb.DataTable.NewRow
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on dbCombo by owning herb_id. When an owner has several detail rows, only the
    ''' first is returned.
    ''' </summary>
    Public Function drCombo(ByVal psHerbID As String) As DataRow
        Dim adr() As DataRow = Nothing

        Try
            adr = dbCombo.DataTable.Select("herb_id = '" & psHerbID.Replace("'", "''") & "'")
            If adr.Length > 0 Then
                Return adr(0)
            Else
                Return dbCombo.DataTable.NewRow
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return dbCombo.DataTable.NewRow
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Saves a new item. After validation, a single dbHerb transaction inserts the item row, one
    ''' current-stock row for each location from fetchLocation, and one detail row for each row of
    ''' dbCombo's table, then commits. Each failing statement shows the "save failed" message in the
    ''' UI language and returns False at once; True comes only from a successful commit.
    ''' </summary>
    Public Function bInsertHerb(ByVal pdr As DataRow, ByVal pbComboHerb As Boolean, ByVal psComboQty As String, ByVal psComboUnit As String, _
                                ByVal psComboEngUnit As String, ByVal psStaff As String) As Boolean
        Dim dbLocation As New clsDB

        Try
            dbLocation = New clsDB(clsSQL.fetchLocation)

            ' bValidation can delete or clear dbCombo rows, so it must run before the detail loop
            ' reads them.
            If Not bValidation(pdr, pbComboHerb, psComboQty) Then
                Return False
            End If

            dbHerb.beginTransaction(True)

            If Not dbHerb.bExNonQuery(clsSQL.insertHerb(pdr, psStaff), True, , "tcma") Then
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

            ' Every location gets a stock row for the new item, keyed by its trimmed location_id.
            For Each drLoc As DataRow In dbLocation.DataTable.Rows
                If Not dbHerb.bExNonQuery(clsSQL.insertCurrentStock(pdr.Item("herb_id").ToString, drLoc.Item("location_id").ToString.Trim), True, , "tcma") Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        Case "sc"
                            MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                        Case "en"
                            MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                        Case Else
                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    End Select
                    Return False
                End If
            Next

            With dbCombo.DataTable
                For ivar As Integer = 0 To .Rows.Count - 1
                    ' Each detail row is stored under the id from pdr, together with the combo
                    ' quantity and units passed in.
                    If Not dbHerb.bExNonQuery(clsSQL.insertHerbComboDetail(.Rows(ivar), pdr.Item("herb_id").ToString, pbComboHerb, psComboQty, psComboUnit, psComboEngUnit, psStaff), True, , "tcma") Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            Case "sc"
                                MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                            Case "en"
                                MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                            Case Else
                                MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        End Select
                        Return False
                    End If
                Next
            End With

            If dbHerb.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Saves changes to an existing item in one transaction. It updates the item row, deletes all
    ''' of the item's stored combo details, then inserts the current detail rows again. Additions,
    ''' removals and edits are therefore all written by replacing the whole set, and messages and
    ''' early False returns work as in bInsertHerb.
    ''' </summary>
    Public Function bUpdateHerb(ByVal pdr As DataRow, ByVal pbComboHerb As Boolean, ByVal psComboQty As String, ByVal psComboUnit As String, _
                                ByVal psComboEngUnit As String, ByVal psStaff As String) As Boolean
        Try
            If Not bValidation(pdr, pbComboHerb, psComboQty) Then
                Return False
            End If

            dbHerb.beginTransaction(True)

            If Not dbHerb.bExNonQuery(clsSQL.updateHerb(pdr, psStaff), True, , "tcma") Then
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If

            With dbCombo.DataTable
                ' The delete runs even when no details remain, so an item whose details were all
                ' removed or cleared ends with none stored.
                If Not dbHerb.bExNonQuery(clsSQL.deleteHerbComboDetail(pdr.Item("herb_id").ToString), True, , "tcma") Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        Case "sc"
                            MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                        Case "en"
                            MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                        Case Else
                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    End Select
                    Return False
                End If

                For i As Integer = 0 To .Rows.Count - 1
                    ' Deleted rows are skipped, because reading the field values of a row in
                    ' Deleted state throws, and those rows are meant to vanish with the delete
                    ' above.
                    If Not .Rows(i).RowState = DataRowState.Deleted Then
                        ' Details are inserted under the HerbID property rather than pdr's id, so
                        ' the property must hold this item's id before the call.
                        If Not dbHerb.bExNonQuery(clsSQL.insertHerbComboDetail(.Rows(i), Me.sHerbID, pbComboHerb, psComboQty, psComboUnit, psComboEngUnit, psStaff), True, , "tcma") Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        End If
                    End If
                Next

            End With

            If dbHerb.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the status update for one item as a single statement with no transaction. It returns
    ''' the result of bExNonQuery, or False after logging an error.
    ''' </summary>
    Public Function bUpdateHerbStatus(ByVal psHerbID As String, ByVal psStaff As String) As Boolean
        Try
            Return dbHerb.bExNonQuery(clsSQL.updateHerbStatus(psHerbID.Replace("'", "''"), psStaff), True, , "tcma")
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

#Region "PrivateMethod"

    ''' <summary>
    ''' Finds the next combo_id for owner psID by filtering the table's DefaultView to that owner,
    ''' sorting descending and adding 1 to the first value. With no rows at all, or none for that
    ''' owner, it gives "1"; on error it returns "". The Finally clears the RowFilter, but the
    ''' descending Sort stays set.
    ''' </summary>
    Private Function sMaxComboID(ByVal pdt As DataTable, ByVal psID As String) As String

        Try
            If pdt.Rows.Count > 0 Then

                With pdt.DefaultView
                    .RowFilter = "herb_id = '" & psID.Replace("'", "''") & "'"

                    If .Count > 0 Then
                        .Sort = "combo_id DESC"

                        ' Example: stored combo_ids 1 and 2 for this owner sort as 2, 1, and the
                        ' method returns 3.
                        Return .Item(0).Item("combo_id") + 1
                    Else
                        Return "1"
                    End If
                End With
            Else
                Return "1"
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        Finally
            pdt.DefaultView.RowFilter = ""
        End Try

    End Function

    ''' <summary>
    ''' Checks an item row before saving and shows the first failing rule as a message in the UI
    ''' language. It checks required names and brands, the concentration, and, for items other than
    ''' herbal combos, units and numeric fields. New items are also checked for duplicates. Once the
    ''' field checks pass, it trims dbCombo to the item's type, or clears it for a non-combo item,
    ''' so the detail rows change as part of checking.
    ''' </summary>
    Private Function bValidation(ByVal pdr As DataRow, ByVal pbComboHerb As Boolean, ByVal psComboQty As String) As Boolean

        Try

            ' Duplicate checks apply only to new items. They use DataTable.Select on dbHerb, which
            ' sees the whole loaded table regardless of any grid filter but nothing saved since
            ' the last fetchHerb or reloadHerb.
            If Not Me.bEditMode Then
                If pdr.Item("herb_id").ToString = "" Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("請輸入藥物編號", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("请输入药物编号", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Please input Item ID", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("請輸入藥物編號", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False

                ElseIf Me.dbHerb.DataTable.Select("herb_id = '" & pdr.Item("herb_id").ToString.Replace("'", "''") & "'").Length > 0 Then

                    Select Case msLang
                        Case "tc"
                            MsgBox("藥物編號重複", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("药物编号重复", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Duplicated Item ID", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("藥物編號重複", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False

                ElseIf Me.dbHerb.DataTable.Select("herb_name_tc = '" & pdr.Item("herb_name_tc").ToString.Replace("'", "''") & "' AND herb_brand_tc = '" & pdr.Item("herb_brand_tc").ToString.Replace("'", "''") & "'").Length > 0 Or _
                    Me.dbHerb.DataTable.Select("herb_name_sc = '" & pdr.Item("herb_name_sc").ToString.Replace("'", "''") & "' AND herb_brand_sc = '" & pdr.Item("herb_brand_sc").ToString.Replace("'", "''") & "'").Length > 0 Or _
                    Me.dbHerb.DataTable.Select("herb_name_en_lt = '" & pdr.Item("herb_name_en_lt").ToString.Replace("'", "''") & "' AND herb_brand_en = '" & pdr.Item("herb_brand_en").ToString.Replace("'", "''") & "'").Length > 0 Then

                    ' The name-and-brand clash is tested per language pair, so the same Chinese
                    ' name under the same Chinese brand fails even when the English values differ.
                    Select Case msLang
                        Case "tc"
                            MsgBox("已有相同的藥物<" & pdr.Item("herb_name_tc").ToString & ">存在於品牌<" & pdr.Item("herb_brand_tc").ToString & ">", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("已有相同的药物<" & pdr.Item("herb_name_sc").ToString & ">存在于品牌<" & pdr.Item("herb_brand_sc").ToString & ">", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("<" & pdr.Item("herb_name_en_lt").ToString & "> of <" & pdr.Item("herb_brand_en").ToString & "> already exists", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("已有相同的藥物<" & pdr.Item("herb_name_tc").ToString & ">存在於品牌<" & pdr.Item("herb_brand_tc").ToString & ">", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False

                ElseIf Not pdr.Item("herb_barcode").ToString.Trim = "" Then
                    ' The barcode test runs only after the earlier tests pass and only for a
                    ' non-blank trimmed barcode, so an empty barcode may repeat.
                    If Me.dbHerb.DataTable.Select("herb_barcode = '" & pdr.Item("herb_barcode").ToString.Trim.Replace("'", "''") & "'").Length > 0 Then
                        Select Case msLang
                            Case "tc"
                                MsgBox("已有相同的藥物條碼", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("已有相同的药物条码", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Barcode", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("已有相同的藥物條碼", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        Return False
                    End If
                End If
            End If
            ' From here on, the required-field checks apply to new and existing items alike.
            If pdr.Item("herb_name_tc").ToString = "" Then
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入藥物中文名稱", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入药物中文名称", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Chi. Name", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入藥物中文名稱", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            If pdr.Item("herb_name_en_lt").ToString = "" Then
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入藥物英文名稱", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入药物英文名称", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Eng. Name", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入藥物英文名稱", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            If pdr.Item("herb_brand_tc").ToString = "" Then
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入藥物中文品牌", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入药物中文品牌", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Chi. Brand Name", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入藥物中文品牌", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            If pdr.Item("herb_brand_en").ToString = "" Then
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入藥物英文品牌", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入药物英文品牌", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Eng. Brand Name", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入藥物英文品牌", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            ' For herb_type True, herb_ratio must be greater than zero.
            If pdr.Item("herb_type") = True Then
                If Not pdr.Item("herb_ratio") > 0 Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("請輸入藥物濃度", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("请输入药物浓度", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Please input Concentration", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("請輸入藥物濃度", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If
            End If

            ' The empty Then branch skips every unit and numeric check when the brand is herbal in
            ' either language and the item is a combo. All other items need both units, a positive
            ' weight and optimal stock, and a non-negative safe value, minimum stock, cost and
            ' dispensing cost.
            If (pdr.Item("herb_brand_tc").ToString.Trim = "草藥" Or pdr.Item("herb_brand_en").ToString.Trim = "Herbal") And _
                Convert.ToBoolean(pdr.Item("herb_combo")) Then
            Else
                If pdr.Item("herb_pres_unit_tc").ToString = "" Or pdr.Item("herb_pres_unit_en").ToString = "" Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("請輸入處方單位", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("请输入处方单位", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Please enter Prescription Unit", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("請輸入處方單位", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

                If pdr.Item("herb_stk_unit_tc").ToString = "" Or pdr.Item("herb_stk_unit_en").ToString = "" Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("請輸入入庫單位", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("请输入入库单位", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Please enter Stock-in Unit", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("請輸入入庫單位", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

                Dim aVar As Double = 0
                ' Each check needs TryParse to succeed before CDbl runs, so a non-numeric value
                ' produces the message rather than a conversion error.
                If Double.TryParse(pdr.Item("herb_weight"), aVar) AndAlso CDbl(pdr.Item("herb_weight")) > 0 Then
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("淨重不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("净重不是数字, 小于零或等于零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Net Weight is not numeric, cannot be smaller than or equal to zero", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("淨重不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

                aVar = 0
                If Double.TryParse(pdr.Item("herb_safe_val"), aVar) AndAlso CDbl(pdr.Item("herb_safe_val")) >= 0 Then
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("安全使用量不是數字或小於零", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("安全使用量不是数字或小于零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Max. In-take Input is not numeric or smaller than zero", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("安全使用量不是數字或小於零", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

                aVar = 0
                If Double.TryParse(pdr.Item("herb_min_stk"), aVar) AndAlso CDbl(pdr.Item("herb_min_stk")) >= 0 Then
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("最少量不是數字或小於零", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("最少量不是数字或小于零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Min. Stock Level Input is not numeric and cannot be smaller than zero", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("最少量不是數字或小於零", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

                aVar = 0
                If Double.TryParse(pdr.Item("herb_max_stk"), aVar) AndAlso CDbl(pdr.Item("herb_max_stk")) > 0 Then
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("最佳量不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("最佳量不是数字, 小于零或等于零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Optimal Stock Level Input is not numeric, cannot be smaller than or equal to zero", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("最佳量不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

                aVar = 0
                If Double.TryParse(pdr.Item("herb_cost"), aVar) AndAlso CDbl(pdr.Item("herb_cost")) >= 0 Then
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("預設訂購價不是數字或小於零", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("预设订购价不是数字或小于零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Default Item Cost Input is not numeric and cannot be smaller than zero", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("預設訂購價不是數字或小於零", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

                aVar = 0
                If Double.TryParse(pdr.Item("herb_disp_cost"), aVar) AndAlso CDbl(pdr.Item("herb_disp_cost")) >= 0 Then
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("配藥價不是數字或小於零", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("配药价不是数字或小于零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Dispensing Cost Input is not numeric and cannot be smaller than zero", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("配藥價不是數字或小於零", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

                ' When herb_exp is True, the expensive item's daily cost must also be above zero.
                If pdr.Item("herb_exp") = True Then
                    Dim aExpVar As Double = 0
                    If Double.TryParse(pdr.Item("herb_exp_day_cost"), aExpVar) AndAlso CDbl(pdr.Item("herb_exp_day_cost")) > 0 Then
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("貴價藥材的收費不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("贵价药材的收费不是数字, 小于零或等于零", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Expensive Item Cost is not numeric, cannot be smaller than or equal to zero", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("貴價藥材的收費不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        Return False
                    End If
                End If
            End If

            If pdr.Item("herb_combo") = True Then
                With dbCombo.DataTable.DefaultView
                    ' IIf inverts herb_type, so the view selects and deletes detail rows of the
                    ' other type; for herb_type True, rows with herbComboDtl_type False are
                    ' removed. Deleting backwards keeps the remaining positions valid, and the
                    ' filter is reset afterwards.
                    .RowFilter = "herbComboDtl_type = " & IIf(pdr.Item("herb_type") = True, False, True) & ""
                    For ivar As Integer = .Count - 1 To 0 Step -1
                        .Delete(ivar)
                    Next
                    .RowFilter = ""
                End With

            End If

            ' A combo needs psComboQty above zero only when pbComboHerb is set.
            If pdr.Item("herb_combo") = True And pbComboHerb Then
                Dim aVar As Double = 0
                If Double.TryParse(psComboQty, aVar) AndAlso CDbl(psComboQty) > 0 Then
                Else
                    Select Case msLang
                        Case "tc"
                            MsgBox("複方成份的重量不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("复方成份的重量不是数字, 小于零或等于零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Net Weight in Combo Details is not numeric, cannot be smaller or equal to zero", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("複方成份的重量不是數字, 小於零或等於零", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If
            ElseIf pdr.Item("herb_combo") = False Then
                ' A non-combo item keeps no details. Rows.Clear removes them outright rather than
                ' marking them Deleted, so the save methods write none.
                dbCombo.DataTable.Rows.Clear()
            End If
            Return True

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

#End Region
End Class

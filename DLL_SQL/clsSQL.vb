Imports MySqlConnector

''' <summary>
''' Builds the statements of the item catalogue for MariaDB (schema: src/tcma.sql), every value a
''' parameter.
''' </summary>
Public Class clsSQL

    ''' <summary>
    ''' The item columns that insertHerb and updateHerb write from the row.
    ''' </summary>
    Private ReadOnly aHerbColumn() As String = {"herb_id", "herb_name_tc", "herb_name_sc", "herb_name_en_lt", "herb_name_en_py", _
        "herb_pinyin", "herb_raw_herb", "herb_stk_no", "herb_type", "herb_brand_tc", "herb_brand_sc", "herb_brand_en", _
        "herb_barcode", "func_id", "herb_combo", "herb_ratio", "herb_remark", "herb_pres_unit_tc", "herb_pres_unit_sc", _
        "herb_pres_unit_en", "herb_stk_unit_tc", "herb_stk_unit_sc", "herb_stk_unit_en", "herb_weight", "herb_def_val", _
        "herb_safe_val", "herb_min_stk", "herb_max_stk", "herb_last_cost", "herb_cost", "herb_disp_cost", _
        "herb_exp_max_unit", "herb_exp_unit_cost", "herb_exp", "herb_exp_day_cost", "herb_tax_excluded", "herb_status", _
        "herb_regcode"}

    Private Function cmd(ByVal psSQL As String, ByVal ParamArray paNameValue() As Object) As MySqlCommand
        Dim c As New MySqlCommand(psSQL)
        ' Step 2 walks the list pair by pair. With no pairs the loop runs zero times and the
        ' command carries no parameters.
        For i As Integer = 0 To paNameValue.Length - 1 Step 2
            c.Parameters.AddWithValue(paNameValue(i), paNameValue(i + 1))
        Next
        Return c
    End Function

    ''' <summary>
    ''' The units in use of type "stk" (stock-in) or else "pres" (prescription), as herb_unit_tc/sc/en.
    ''' </summary>
    Private Function sUnitSQL(ByVal type As String) As String
        ' Only "stk" picks the stock-in columns. Any other value, such as "pres", "" or a typo,
        ' falls to the prescription columns. Only these two fixed strings ever reach the SQL text,
        ' so the caller's value is never spliced into it.
        Dim s As String = "herb_" & IIf(type = "stk", "stk", "pres") & "_unit_"
        ' The aliases give both types the same column names, herb_unit_tc/sc/en, for callers to
        ' bind to. Rows whose Chinese unit is empty are dropped. The statement ends on its WHERE
        ' clause so that fetchHerbUnit can append " AND ...".
        Return "SELECT DISTINCT " & s & "tc AS herb_unit_tc, " & s & "sc AS herb_unit_sc, " & s & "en AS herb_unit_en FROM herb WHERE " & s & "tc <> ''"
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps items whose func_id matches no function, with func_name null. The type
    ''' column is '*' when herb_type is true (nonzero) and '' otherwise.
    ''' </summary>
    Public Function fetchHerb() As MySqlCommand
        Return cmd("SELECT h.*, f.func_name, IF(h.herb_type, '*', '') AS type FROM herb h LEFT JOIN func f ON f.func_id = h.func_id ORDER BY h.herb_id")
    End Function

    ''' <summary>
    ''' Returns every combo row of one item. The ingredient's names and brands are renamed with
    ''' herbComboDtl_ prefixes, so the table has one flat row per ingredient and
    ''' insertHerbComboDetail can read it back. The LEFT JOIN keeps a row whose ingredient item no
    ''' longer exists, with those names null.
    ''' </summary>
    Public Function fetchHerbCombeDetail(ByVal psHerbID As String) As MySqlCommand
        Return cmd("SELECT d.herb_id, d.combo_id, d.herbComboDtl_type, d.herbComboDtl_combo_amt, d.herbComboDtl_combo_unit_tc, " & _
                   "d.herbComboDtl_combo_unit_sc, d.herbComboDtl_combo_unit_en, d.herbComboDtl_herb_id, " & _
                   "h.herb_name_tc AS herbComboDtl_herb_name_tc, h.herb_name_sc AS herbComboDtl_herb_name_sc, " & _
                   "h.herb_name_en_lt AS herbComboDtl_herb_name_en_lt, h.herb_name_en_py AS herbComboDtl_herb_name_en_py, " & _
                   "h.herb_pinyin AS herbComboDtl_herb_pinyin, h.herb_brand_tc AS herbComboDtl_herb_brand_tc, " & _
                   "h.herb_brand_sc AS herbComboDtl_herb_brand_sc, h.herb_brand_en AS herbComboDtl_herb_brand_en, " & _
                   "d.herbComboDtl_herb_amt, d.herbComboDtl_herb_unit_tc, d.herbComboDtl_herb_unit_sc, d.herbComboDtl_herb_unit_en " & _
                   "FROM herbComboDtl d LEFT JOIN herb h ON h.herb_id = d.herbComboDtl_herb_id WHERE d.herb_id = @herb_id ORDER BY d.combo_id", _
                   "@herb_id", psHerbID)
    End Function

    ''' <summary>
    ''' Gives the same units as fetchHerbUnitByType("pres"), but under the herb_pres_unit_* names
    ''' instead of the shared aliases.
    ''' </summary>
    Public Function fetchHerbPresUnit() As MySqlCommand
        Return cmd("SELECT DISTINCT herb_pres_unit_tc, herb_pres_unit_sc, herb_pres_unit_en FROM herb WHERE herb_pres_unit_tc <> ''")
    End Function

    ''' <summary>
    ''' DISTINCT applies to the whole three-language triple, so a Chinese brand stored with two
    ''' English spellings appears twice.
    ''' </summary>
    Public Function fetchBrandAllLang() As MySqlCommand
        Return cmd("SELECT DISTINCT herb_brand_tc, herb_brand_sc, herb_brand_en FROM herb ORDER BY herb_brand_tc")
    End Function

    ''' <summary>
    ''' One column herb_brand, each brand in psLang (tc, sc or en); pbInUse keeps the brands of items in use.
    ''' </summary>
    Public Function fetchBrand(ByVal pbInUse As Boolean, ByVal psLang As String) As MySqlCommand
        ' Only "sc" and "en" select their own column; every other value, including an empty one,
        ' uses tc. The column name is therefore built only from fixed strings.
        Dim sCol As String = "herb_brand_" & IIf(psLang = "sc" Or psLang = "en", psLang, "tc")
        ' <=> is null-safe equality. NOT herb_status <=> 'N' keeps items whose status is null as
        ' in use, where NOT herb_status = 'N' would drop them. The sort uses the alias, so it
        ' orders by the chosen language.
        Return cmd("SELECT DISTINCT " & sCol & " AS herb_brand FROM herb" & IIf(pbInUse, " WHERE NOT herb_status <=> 'N'", "") & " ORDER BY herb_brand")
    End Function

    ''' <summary>
    ''' Lists the brands of every other item, leaving out the one given.
    ''' </summary>
    Public Function fetchHerbBrand(ByVal excludedHerbId As String) As MySqlCommand
        Return cmd("SELECT DISTINCT herb_brand_tc, herb_brand_sc, herb_brand_en FROM herb WHERE herb_id <> @herb_id ORDER BY herb_brand_tc", _
                   "@herb_id", excludedHerbId)
    End Function

    Public Function fetchFunction() As MySqlCommand
        Return cmd("SELECT func_id, func_name FROM func ORDER BY func_id")
    End Function

    Public Function fetchHerbUnitByType(ByVal type As String) As MySqlCommand
        Return cmd(sUnitSQL(type))
    End Function

    ''' <summary>
    ''' Extends the WHERE clause of sUnitSQL, so a unit used only by the excluded item drops out of
    ''' the list.
    ''' </summary>
    Public Function fetchHerbUnit(ByVal type As String, ByVal excludedHerbId As String) As MySqlCommand
        Return cmd(sUnitSQL(type) & " AND herb_id <> @herb_id", "@herb_id", excludedHerbId)
    End Function

    Public Function fetchLocation() As MySqlCommand
        Return cmd("SELECT location_id FROM location ORDER BY location_id")
    End Function

    Private Function herbCommand(ByVal psSQL As String, ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Dim c As MySqlCommand = cmd(psSQL, "@herb_staff", psStaff)
        For Each sCol As String In aHerbColumn
            c.Parameters.AddWithValue("@" & sCol, pdr.Item(sCol))
        Next
        Return c
    End Function

    Public Function insertHerb(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return herbCommand("INSERT INTO herb (" & Join(aHerbColumn, ", ") & ", herb_staff, herb_update) VALUES (@" & _
                           Join(aHerbColumn, ", @") & ", @herb_staff, NOW())", pdr, psStaff)
    End Function

    Public Function updateHerb(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Dim aSet As New List(Of String)
        For Each sCol As String In aHerbColumn
            aSet.Add(sCol & " = @" & sCol)
        Next
        Return herbCommand("UPDATE herb SET " & Join(aSet.ToArray, ", ") & ", herb_staff = @herb_staff, herb_update = NOW() WHERE herb_id = @herb_id", _
                           pdr, psStaff)
    End Function

    ''' <summary>
    ''' Every new stock row starts at quantity 0 for one item at one location.
    ''' </summary>
    Public Function insertCurrentStock(ByVal psHerbID As String, ByVal psLocationID As String) As MySqlCommand
        Return cmd("INSERT INTO current_stock (herb_id, location_id, cs_qty) VALUES (@herb_id, @location_id, 0)", _
                   "@herb_id", psHerbID, "@location_id", psLocationID)
    End Function

    ''' <summary>
    ''' One combo row of psHerbID from a row of fetchHerbCombeDetail's table. The combo's own amount and
    ''' units (psComboUnit the Chinese one, for tc and sc) are stored only when pbComboHerb is set.
    ''' </summary>
    Public Function insertHerbComboDetail(ByVal row As DataRow, ByVal psHerbID As String, ByVal pbComboHerb As Boolean, ByVal psComboQty As String, _
                                          ByVal psComboUnit As String, ByVal psComboEngUnit As String, ByVal psStaff As String) As MySqlCommand
        ' @combo_unit fills both the tc and the sc combo unit. When pbComboHerb is False, the
        ' combo amount and all three combo units are DBNull, so they are stored as null. The
        ' ingredient fields come from the row as they stand.
        Return cmd("INSERT INTO herbComboDtl (herb_id, combo_id, herbComboDtl_type, herbComboDtl_herb_id, herbComboDtl_herb_amt, " & _
                   "herbComboDtl_herb_unit_tc, herbComboDtl_herb_unit_sc, herbComboDtl_herb_unit_en, herbComboDtl_combo_amt, " & _
                   "herbComboDtl_combo_unit_tc, herbComboDtl_combo_unit_sc, herbComboDtl_combo_unit_en, herbComboDtl_staff, herbComboDtl_update) " & _
                   "VALUES (@herb_id, @combo_id, @type, @dtl_herb_id, @amt, @unit_tc, @unit_sc, @unit_en, @combo_amt, @combo_unit, @combo_unit, @combo_unit_en, @staff, NOW())", _
                   "@herb_id", psHerbID, "@combo_id", row.Item("combo_id"), "@type", row.Item("herbComboDtl_type"), _
                   "@dtl_herb_id", row.Item("herbComboDtl_herb_id"), "@amt", row.Item("herbComboDtl_herb_amt"), _
                   "@unit_tc", row.Item("herbComboDtl_herb_unit_tc"), "@unit_sc", row.Item("herbComboDtl_herb_unit_sc"), _
                   "@unit_en", row.Item("herbComboDtl_herb_unit_en"), _
                   "@combo_amt", IIf(pbComboHerb, psComboQty, DBNull.Value), "@combo_unit", IIf(pbComboHerb, psComboUnit, DBNull.Value), _
                   "@combo_unit_en", IIf(pbComboHerb, psComboEngUnit, DBNull.Value), "@staff", psStaff)
    End Function

    ''' <summary>
    ''' Removes all combo rows of the item, so they can be written again as a full set.
    ''' </summary>
    Public Function deleteHerbComboDetail(ByVal psHerbID As String) As MySqlCommand
        Return cmd("DELETE FROM herbComboDtl WHERE herb_id = @herb_id", "@herb_id", psHerbID)
    End Function

    ''' <summary>
    ''' Toggles the status: 'N' becomes 'Y', and anything else becomes 'N'. A null status gives a
    ''' null comparison, so IF takes its else branch and stores 'N'.
    ''' </summary>
    Public Function updateHerbStatus(ByVal psHerbID As String, ByVal psStaff As String) As MySqlCommand
        Return cmd("UPDATE herb SET herb_status = IF(herb_status = 'N', 'Y', 'N'), herb_staff = @herb_staff, herb_update = NOW() WHERE herb_id = @herb_id", _
                   "@herb_id", psHerbID, "@herb_staff", psStaff)
    End Function

End Class

Imports System.Drawing
Imports System.Windows.Forms

Public Class clsOther

    ''' <summary>
    ''' Adds a column bound to psDataPropertyName, replacing one already bound to it. piColumnType 0 is a
    ''' text column, 3 a drop-down column offering paItems. A width of 0 keeps the default width.
    ''' piFontStyle is the FontStyle of the column's cells (1 is bold).
    ''' </summary>
    Public Sub addColumn(ByVal pgrd As DataGridView, ByVal psHeader As String, ByVal psDataPropertyName As String, _
                         ByVal piWidth As Integer, ByVal piColumnType As Integer, ByVal pbVisible As Boolean, ByVal pbReadOnly As Boolean, _
                         Optional ByVal piFontStyle As Integer = 0, _
                         Optional ByVal psFormat As String = Nothing, _
                         Optional ByVal pAlignment As DataGridViewContentAlignment = DataGridViewContentAlignment.NotSet, _
                         Optional ByVal paItems() As String = Nothing)
        Dim col As DataGridViewColumn

        If piColumnType = 3 Then
            col = New DataGridViewComboBoxColumn
            If paItems IsNot Nothing Then
                CType(col, DataGridViewComboBoxColumn).Items.AddRange(paItems)
            End If
        Else
            col = New DataGridViewTextBoxColumn
        End If

        col.Name = psDataPropertyName
        col.DataPropertyName = psDataPropertyName
        col.HeaderText = psHeader
        If piWidth > 0 Then
            col.Width = piWidth
        End If
        col.Visible = pbVisible
        col.ReadOnly = pbReadOnly
        If piFontStyle <> 0 Then
            col.DefaultCellStyle.Font = New Font(pgrd.Font, CType(piFontStyle, FontStyle))
        End If
        If psFormat IsNot Nothing Then
            col.DefaultCellStyle.Format = psFormat
        End If
        col.DefaultCellStyle.Alignment = pAlignment

        pgrd.AutoGenerateColumns = False
        If pgrd.Columns.Contains(psDataPropertyName) Then
            pgrd.Columns.Remove(psDataPropertyName)
        End If
        pgrd.Columns.Add(col)
    End Sub

End Class

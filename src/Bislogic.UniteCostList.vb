Imports System.Data.SqlClient
Imports System.Management

Partial Public Class Bislogic

    ''' <summary>
    ''' Fills the report table prnItemSaleMoth for the dates byDayL to byDayR. BETWEEN includes both
    ''' ends. The table is created empty first, then each ticked movement type appends its own rows,
    ''' with one quantity column filled and the rest 0. A store and item can therefore appear in
    ''' several rows, one per block, so totals must be summed by store and item when the table is
    ''' read. Returns True once every chosen block has run, and False at the first statement that
    ''' throws.
    ''' </summary>
    Public Function fun_stockUniteCostList(ByRef DB As ClassDB, ByVal byDayL As String, ByVal byDayR As String, ByVal byinComboType As String, ByVal byinWH As String, ByVal bytxtKW As String, ByVal byCheckBox01 As Boolean, ByVal byCheckBox02 As Boolean, ByVal byCheckBox03 As Boolean, ByVal byCheckBox04 As Boolean, ByVal byCheckBox05 As Boolean, ByVal byCheckBox06 As Boolean, ByVal byCheckBox07 As Boolean, ByVal byCheckBox08 As Boolean, ByVal byCheckBox09 As Boolean, ByVal byCheckBox10 As Boolean, ByVal byCheckBox11 As Boolean, ByVal byCheckBox12 As Boolean, ByRef referrMessage As String) As Boolean
        ' Everything below runs inside this Try. An exception from any block, whether raised while
        ' building text or while executing it, jumps to the Catch, and no later block runs. Rows
        ' written by blocks that already finished stay in prnItemSaleMoth, because nothing in this
        ' method deletes them.
        Try
            ' Each block starts a new statement by assigning to Sqlstr with "=", so text from the
            ' previous block never carries into the next one.
            Dim Sqlstr As String
            ' Starts as an empty string. Every block except the two transfer blocks adds "and
            ' a.A02='...'" only when this holds non-blank text after Fun_Days.Trim.
            Dim SqlStr_Emp As String = ""

            ' Box 12 selects every movement type. It must be expanded here, before any of the If
            ' checks below read the other flags.
            If byCheckBox12 Then
                ' The flags are passed ByVal, so these assignments change only this method's
                ' copies. The caller's own flags keep their values.
                byCheckBox01 = True
                byCheckBox02 = True
                byCheckBox03 = True
                byCheckBox04 = True
                byCheckBox05 = True
                byCheckBox06 = True
                byCheckBox07 = True
                byCheckBox08 = True
                byCheckBox09 = True
                byCheckBox10 = True
                byCheckBox11 = True
                byCheckBox12 = True
            End If
            ' The category list is rewritten once into a quoted IN list, so every block below can
            ' paste it unchanged into "c.C04 in (...)".
            If Fun_Days.Trim(byinComboType) <> "" Then
                ' After this line byinComboType holds SQL text returned by fun_SqlInList, not the
                ' caller's raw selection. When the input is blank it is left unchanged, and no
                ' block adds a category condition.
                byinComboType = fun_SqlInList(DB, byinComboType)
            End If
            ' The creation query uses the sales pair TBB009/TBB011 only for its row shape. Its
            ' aliases become the column names that every insert below lists, so renaming an alias
            ' here means changing all nineteen column lists to match.
            Sqlstr = " select a.A02 as store,"
            Sqlstr = Sqlstr & "b.C01 as Item,c.C01 as ItemName,"
            ' SaleQty takes its type from the sum expression, while the other quantity columns
            ' take theirs from Ft_Cdbl of "0". Both kinds must accept the sums and literals that
            ' the later inserts write into them.
            Sqlstr = Sqlstr & " " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as SaleQty,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as RSaleQty,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryC,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryS,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EmpInvtry,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryC,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryS,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnEmpInvtry,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as CsaleQty,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as FsaleQty,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
            Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
            ' Every insert in this method writes 0 to BeginQty and EndQty.
            Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
            ' EndQty is the nineteenth and last column. Several later selects give their values
            ' without aliases, so they depend on this order.
            Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
            ' SELECT INTO with "where 1=0" copies no rows. It only creates the table, and each
            ' column takes its type from the expressions above. Changing one of those expressions
            ' changes the column type that every later insert must fit into. Creating the table
            ' fails if it already exists.
            Sqlstr = Sqlstr & " into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " from ((TBB009 a "
            ' Each join is wrapped in its own pair of parentheses. Every block below uses the same
            ' ((header inner join detail) left join TBA011) form.
            Sqlstr = Sqlstr & " inner join TBB011 b on a.a01=b.a01 and a.a02=b.a02)"
            Sqlstr = Sqlstr & " left join TBA011 c on b.c01=c.a01)"
            Sqlstr = Sqlstr & " where 1=0"
            ' The grouping is needed only because SaleQty above is an aggregate. With no rows
            ' selected it changes nothing.
            Sqlstr = Sqlstr & " Group by a.a02,b.C01,c.C01,a.C03"
            ' Every statement runs through the same DB.objCmd, replacing its CommandText, so all
            ' of them share its connection.
            DB.objCmd.CommandText = Sqlstr
            ' Creating the table fails when it already exists, so the caller must remove any
            ' prnItemSaleMoth left by an earlier run first. Otherwise this call throws, the Catch
            ' returns False, and no block runs.
            DB.objCmd.ExecuteNonQuery()

            ' Purchase receipts from TBB014/TBB015 add b.C04 into 進貨數量, and the second statement
            ' below offsets them.
            If byCheckBox09 Then
                ' In INSERT ... SELECT the values are matched to this column list by position, not
                ' by the select's aliases. The aliases in each select therefore only label the
                ' values, and the order of the nineteen expressions decides where each sum lands.
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select a.A02 as store,"
                Sqlstr = Sqlstr & "b.C01 as Item,c.C01 as ItemName,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as SaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as RSaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnEmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as CsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as FsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                ' Sums b.C04 per store, item and item name within the date range. The sum
                ' expression is built by Ft_IIF_ISnull_Sum for the database type in DB.PubDBType.
                Sqlstr = Sqlstr & " " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                ' The date comes from the header's a.C01, not from any detail column, so all lines
                ' of one document fall inside or outside the range together.
                Sqlstr = Sqlstr & " from ((TBB014 a "
                Sqlstr = Sqlstr & " inner join TBB015 b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.C01=c.a01)"
                ' Both bounds pass through DB.sqlstr and are compared with BETWEEN. A byDayL later
                ' than byDayR matches no rows, so the block inserts nothing and raises no error.
                Sqlstr = Sqlstr & " where  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                ' A blank warehouse means all warehouses. Each source table keeps the warehouse in
                ' its own column: C18 here, C13 for TBB016 and TBB006, C43 for sales, C11 for
                ' TBB018, C10 for TBB020, and C02/C03 for transfers. A Nothing warehouse throws on
                ' Trim and the method returns False.
                If byinWH.Trim = "" Then
                Else
                    ' Keeps only the header rows whose C18 equals byinWH.
                    Sqlstr = Sqlstr & " and a.C18=" & DB.sqlstr(byinWH, False)
                End If
                ' The store condition tests the header's A02, the same column that becomes the
                ' report's store value.
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                ' Because c is left joined, items missing from TBA011 have null c columns. They
                ' drop out whenever the category or keyword filter is applied.
                If Fun_Days.Trim(byinComboType) <> "" Then
                    ' Every block reuses the same prepared list text, so all of them filter on
                    ' exactly the same categories.
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                ' The keyword is matched against c.C01 or c.A01. The surrounding parentheses keep
                ' the OR from escaping the date, warehouse and category conditions. VB compares
                ' Nothing as equal to "", so a Nothing keyword also skips this filter.
                If bytxtKW <> "" Then
                    ' Ft_Like takes the connector to place before its condition. This first call
                    ' writes "and(" with the c.C01 test, the second adds "or" with the c.A01 test,
                    ' and the ")" after the second call closes the group.
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                ' Grouping by store, item and item name adds at most one row per such combination.
                ' Because of the left join, an item missing from TBA011 still forms a group with a
                ' null name when no category or keyword filter is set.
                Sqlstr = Sqlstr & " Group by a.A02,b.C01,c.C01"
                ' Each block's statement runs as soon as it is built, so the blocks take effect in
                ' the order they appear here.
                DB.objCmd.CommandText = Sqlstr
                ' The returned row count is not used. An empty result just adds no rows.
                DB.objCmd.ExecuteNonQuery()

                ' This second half of the purchase block runs only together with the receipts
                ' above, because both sit under byCheckBox09. An error in the first statement
                ' skips this one.
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select a.A02 as store,"
                Sqlstr = Sqlstr & "b.C01 as Item,c.C01 as ItemName,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as SaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as RSaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnEmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as CsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as FsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                ' Lines from TBB016/TBB017 are negated into the same purchase column, so they net
                ' against the receipts above. For example, 10 received and 3 returned give rows of
                ' 10 and -3, which total 7.
                Sqlstr = Sqlstr & " -" & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C03") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                ' These detail lines are joined to their header on both a01 and a02, as in the
                ' receipt statement, and b.C01 gives the item key.
                Sqlstr = Sqlstr & " from ((TBB016 a "
                Sqlstr = Sqlstr & " inner join TBB017 b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.C01=c.a01)"
                ' Uses the same header date column and the same inclusive bounds as the receipts,
                ' so returns and receipts cover exactly the same days.
                Sqlstr = Sqlstr & " where  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    ' This pair keeps its warehouse in C13, not C18.
                    Sqlstr = Sqlstr & " and a.C13=" & DB.sqlstr(byinWH, False)
                End If
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                ' Grouping gives one negative row per store, item and name. The reader adds it to
                ' the matching receipt row.
                Sqlstr = Sqlstr & " Group by a.A02,b.C01,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()
            End If

            '盤盈虧
            If byCheckBox10 Then
                ' Box 10 adds a single block from the TBB006/TBB007 pair. Its sum goes into 盤點數量,
                ' and every other quantity is 0.
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select a.A02 as store,"
                Sqlstr = Sqlstr & "b.C01 as Item,c.C01 as ItemName,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as SaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as RSaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnEmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as CsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as FsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                ' Stock count quantities from TBB006/TBB007 go into 盤點數量.
                Sqlstr = Sqlstr & " " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                Sqlstr = Sqlstr & " from ((TBB006 a "
                Sqlstr = Sqlstr & " inner join TBB007 b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.C01=c.a01)"
                ' The count date is the header's C01, just as in the other blocks.
                Sqlstr = Sqlstr & " where  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    ' TBB006 also keeps its warehouse in C13.
                    Sqlstr = Sqlstr & " and a.C13=" & DB.sqlstr(byinWH, False)
                End If
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                Sqlstr = Sqlstr & " Group by a.A02,b.C01,c.C01"
                DB.objCmd.CommandText = Sqlstr
                ' An empty date range or an over-narrow filter just adds no count rows.
                DB.objCmd.ExecuteNonQuery()
            End If


            ' Box 7 adds two statements: sales into SaleQty and returns into RSaleQty. Both read
            ' the warehouse from C43 and skip lines whose b.C02 is 0.
            If byCheckBox07 Then
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select a.A02 as store,"
                Sqlstr = Sqlstr & "b.C01 as Item,c.C01 as ItemName,"
                ' Sale quantities come from the detail column C02. The receipt block reads C04,
                ' and the purchase-return block reads C03.
                Sqlstr = Sqlstr & " " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as SaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as RSaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnEmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as CsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as FsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                ' Same source pair as the creation query, but this time rows are actually
                ' selected.
                Sqlstr = Sqlstr & " from ((TBB009 a "
                Sqlstr = Sqlstr & " inner join TBB011 b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.c01=c.a01)"
                Sqlstr = Sqlstr & " where  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    ' Sales headers keep their warehouse in C43.
                    Sqlstr = Sqlstr & " and a.C43=" & DB.sqlstr(byinWH, False)
                End If
                ' Zero-quantity sale lines are skipped so they add no empty rows to the report.
                Sqlstr = Sqlstr & " and b.C02<>0 "
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                Sqlstr = Sqlstr & " Group by a.a02,b.C01,c.C01"
                DB.objCmd.CommandText = Sqlstr
                ' Runs the sales insert before the returns insert. An error here skips the
                ' returns.
                DB.objCmd.ExecuteNonQuery()

                ' This second statement has no flag check of its own. It runs whenever box 7 is
                ' ticked.
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                ' Plain literals are enough from here on, because the columns were already typed
                ' when the table was created.
                Sqlstr = Sqlstr & " select a.a02 as store,b.C01 as Item,c.C01 as ItemName,"
                Sqlstr = Sqlstr & " 0 as SaleQty,"
                ' Return quantities are summed from b.C02 of TBB011R. For example, 5 sold and 2
                ' returned for one store and item give one row with SaleQty 5 and another with
                ' RSaleQty 2.
                Sqlstr = Sqlstr & " " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as RSaleQty,"
                Sqlstr = Sqlstr & " 0 as InvtryC,"
                Sqlstr = Sqlstr & " 0 as InvtryS,"
                Sqlstr = Sqlstr & " 0 as EmpInvtry,"
                Sqlstr = Sqlstr & " 0 as UnInvtryC,"
                Sqlstr = Sqlstr & " 0 as UnInvtryS,"
                Sqlstr = Sqlstr & " 0 as UnEmpInvtry,"
                Sqlstr = Sqlstr & " 0 as CsaleQty,"
                Sqlstr = Sqlstr & " 0 as FsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                ' Returns from TBB009R/TBB011R go into RSaleQty as positive sums, kept apart from
                ' SaleQty rather than netted against it.
                Sqlstr = Sqlstr & " from ((TBB009R a "
                Sqlstr = Sqlstr & " inner join TBB011R b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.c01=c.a01)"
                Sqlstr = Sqlstr & " where  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                ' Returns use the same warehouse column, C43, as sales.
                If byinWH.Trim = "" Then
                Else
                    Sqlstr = Sqlstr & " and a.C43=" & DB.sqlstr(byinWH, False)
                End If

                ' As with sales, return lines with a quantity of 0 are left out.
                Sqlstr = Sqlstr & " and b.C02<>0 "
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                Sqlstr = Sqlstr & " Group by a.a02,b.C01,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()

            End If

            ' TBB018 feeds the Invtry columns and TBB020 the UnInvtry columns. An a.C08 of '1',
            ' '2' or '3' picks the C, S or Emp column of that group.
            If byCheckBox01 Then
                ' Box 1 is the first of six blocks over two header/detail pairs. Those blocks
                ' differ only in the source pair, the C08 value, the warehouse column and the
                ' position of the sum.
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                ' This select gives its values by position with no aliases, so their order must
                ' match the column list above. Here the sum lands in InvtryC. Unlike the sales and
                ' purchase blocks, the item key is b.C02, and TBA011 is joined on it.
                Sqlstr = Sqlstr & " select a.a02,b.C02,c.C01,0,0,"
                ' After the sum come five zeros for InvtryS, EmpInvtry, UnInvtryC, UnInvtryS and
                ' UnEmpInvtry, and the next line's two zeros fill CsaleQty and FsaleQty. Adding or
                ' dropping one zero shifts every later value into the wrong column or makes the
                ' counts disagree.
                Sqlstr = Sqlstr & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & ",0,0,0,0,0,"
                ' These are the last bare positional values. From 調出數量 on, the select uses named
                ' Ft_Cdbl expressions again, but these too are matched by position.
                Sqlstr = Sqlstr & " 0,0,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                ' TBB018 and TBB019 are joined on a01 and a02. The item comes from b.C02 and the
                ' quantity from b.C04.
                Sqlstr = Sqlstr & " from ((TBB018 a inner join TBB019 b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.c02=c.a01)"
                ' a.C08 is compared as the text '1'. Headers with C08 '2' or '3' are picked up by
                ' boxes 2 and 3, and a header with any other C08 value appears in none of these
                ' six blocks.
                Sqlstr = Sqlstr & " where a.C08='1' and a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    ' TBB018 keeps its warehouse in C11.
                    Sqlstr = Sqlstr & " and a.C11=" & DB.sqlstr(byinWH, False)
                End If
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                ' The group keys use b.C02 so they match the item expression in the select list.
                Sqlstr = Sqlstr & " Group by a.a02,b.C02,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()
            End If
            ' Box 4 reads TBB020/TBB021 with C08='1', the same pattern as box 1 but for the other
            ' pair.
            If byCheckBox04 Then
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select a.a02,b.C02,c.C01,0,0,"
                ' By position, the sum lands in UnInvtryC.
                Sqlstr = Sqlstr & "0,0,0," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & ",0,0,"
                Sqlstr = Sqlstr & " 0,0,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                Sqlstr = Sqlstr & " from ((TBB020 a inner join TBB021 b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.c02=c.a01)"
                Sqlstr = Sqlstr & " where a.C08='1' and a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    ' TBB020 keeps its warehouse in C10.
                    Sqlstr = Sqlstr & " and a.C10=" & DB.sqlstr(byinWH, False)
                End If
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                Sqlstr = Sqlstr & " Group by a.a02,b.C02,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()
            End If
            ' Box 2 repeats box 1 for headers whose C08 is '2'.
            If byCheckBox02 Then
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select a.a02,b.C02,c.C01,0,0,"
                ' By position, the sum lands in InvtryS.
                Sqlstr = Sqlstr & " 0," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & ",0,0,0,0,"
                Sqlstr = Sqlstr & " 0,0,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                Sqlstr = Sqlstr & " from ((TBB018 a inner join TBB019 b on a.a01=b.a01 and a.a02=b.a02) "
                Sqlstr = Sqlstr & " left join TBA011 c on b.c02=c.a01)"
                Sqlstr = Sqlstr & " where a.C08='2' and a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    Sqlstr = Sqlstr & " and a.C11=" & DB.sqlstr(byinWH, False)
                End If
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                Sqlstr = Sqlstr & " Group by a.a02,b.C02,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()
            End If
            ' Box 5 repeats box 4 for headers whose C08 is '2'.
            If byCheckBox05 Then
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select a.a02,b.C02,c.C01,0,0,"
                ' By position, the sum lands in UnInvtryS.
                Sqlstr = Sqlstr & " 0,0,0,0," & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C04") & ",0,"
                Sqlstr = Sqlstr & " 0,0,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                Sqlstr = Sqlstr & " from ((TBB020 a inner join TBB021 b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.c02=c.a01)"
                Sqlstr = Sqlstr & " where a.C08='2' and  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    Sqlstr = Sqlstr & " and a.C10=" & DB.sqlstr(byinWH, False)
                End If
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                Sqlstr = Sqlstr & " Group by a.a02,b.C02,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()
            End If

            ' Box 3 repeats box 1 for headers whose C08 is '3'.
            If byCheckBox03 Then
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select a.a02,b.C02,c.C01,0,0,"
                ' The sum is written directly rather than through Ft_IIF_ISnull_Sum. SQL SUM over
                ' only null values gives null, so a group whose C04 values are all null stores
                ' null in EmpInvtry.
                Sqlstr = Sqlstr & " 0,0,sum(b.C04),0,0,0,"
                Sqlstr = Sqlstr & " 0,0,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                Sqlstr = Sqlstr & " from ((TBB018 a inner join TBB019 b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.c02=c.a01)"
                Sqlstr = Sqlstr & " where a.C08='3' and  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    Sqlstr = Sqlstr & " and a.C11=" & DB.sqlstr(byinWH, False)
                End If
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                Sqlstr = Sqlstr & " Group by a.a02,b.C02,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()
            End If
            ' Box 6 repeats box 4 for headers whose C08 is '3'.
            If byCheckBox06 Then
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select a.a02,b.C02,c.C01,0,0,"
                ' As with EmpInvtry, this plain sum stores null for a group whose C04 values are
                ' all null. The value lands in UnEmpInvtry.
                Sqlstr = Sqlstr & " 0,0,0,0,0,sum(b.C04),"
                Sqlstr = Sqlstr & " 0,0,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                Sqlstr = Sqlstr & " from ((TBB020 a inner join TBB021 b on a.a01=b.a01 and a.a02=b.a02)"
                Sqlstr = Sqlstr & " left join TBA011 c on b.c02=c.a01)"
                Sqlstr = Sqlstr & " where a.C08='3' and  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    Sqlstr = Sqlstr & " and a.C10=" & DB.sqlstr(byinWH, False)
                End If
                If Fun_Days.Trim(SqlStr_Emp) <> "" Then
                    Sqlstr = Sqlstr & " and a.A02='" & SqlStr_Emp & "'"
                End If
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                Sqlstr = Sqlstr & " Group by a.a02,b.C02,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()
            End If

            ' Box 8 adds two passes over the TBB107/TBB108 transfers. Unlike every other block,
            ' neither pass adds the a.A02 store condition.
            If byCheckBox08 Then
                '品號查詢時調出數據為A
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                ' The store is fixed to 'A' and rows are grouped by item only, so transfers from
                ' every store collapse into one row per item.
                Sqlstr = Sqlstr & " select 'A' as store,"
                Sqlstr = Sqlstr & "b.C01 as Item,c.C01 as ItemName,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as SaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as RSaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnEmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as CsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as FsaleQty,"
                ' The outgoing quantity is summed from b.C02 of TBB108.
                Sqlstr = Sqlstr & " " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as 調出數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                Sqlstr = Sqlstr & " from ((TBB107 a "
                ' TBB107 and TBB108 are joined on a01 alone, while the other header/detail pairs
                ' also match a02.
                Sqlstr = Sqlstr & " inner join TBB108 b on a.a01=b.a01 )"
                Sqlstr = Sqlstr & " left join TBA011 c on b.c01=c.a01)"
                ' The transfer header keeps its date in a.C01, like the other headers, and the
                ' same inclusive bounds apply.
                Sqlstr = Sqlstr & " where  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    ' Transfers out filter the warehouse on a.C02, and transfers in below use
                    ' a.C03. With no warehouse given, each transfer is counted in both 調出數量 and
                    ' 調入數量.
                    Sqlstr = Sqlstr & " and a.C02=" & DB.sqlstr(byinWH, False)
                End If
                ' Zero-quantity transfer lines are skipped in both passes.
                Sqlstr = Sqlstr & " and b.C02<>0 "
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                ' For example, two transfers of 3 and 4 units of one item give a single row with
                ' 調出數量 7 in this pass.
                Sqlstr = Sqlstr & " Group by b.C01,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()

                ' This is a second pass over the same transfers, putting the quantity into 調入數量
                ' instead of 調出數量.
                Sqlstr = " insert into " & fun_TQL.Ft_Tb(DB.PubDBType, "prnItemSaleMoth") & " (store,Item,ItemName,SaleQty,RSaleQty,"
                Sqlstr = Sqlstr & " InvtryC,InvtryS, EmpInvtry,"
                Sqlstr = Sqlstr & " UnInvtryC,UnInvtryS,UnEmpInvtry,"
                Sqlstr = Sqlstr & " CsaleQty, FsaleQty,調出數量,調入數量,進貨數量,盤點數量,BeginQty,EndQty)"
                Sqlstr = Sqlstr & " select 'A' as store,"
                Sqlstr = Sqlstr & "b.C01 as Item,c.C01 as ItemName,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as SaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as RSaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as InvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryC,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnInvtryS,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as UnEmpInvtry,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as CsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as FsaleQty,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 調出數量,"
                ' The incoming quantity is the same b.C02, placed one column later.
                Sqlstr = Sqlstr & " " & fun_TQL.Ft_IIF_ISnull_Sum(DB.PubDBType, "b.C02") & " as 調入數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 進貨數量,"
                Sqlstr = Sqlstr & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as 盤點數量"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as BeginQty"
                Sqlstr = Sqlstr & "," & fun_TQL.Ft_Cdbl(DB.PubDBType, "0") & " as EndQty"
                Sqlstr = Sqlstr & " from ((TBB107 a "
                Sqlstr = Sqlstr & " inner join TBB108 b on a.a01=b.a01 )"
                Sqlstr = Sqlstr & " left join TBA011 c on b.c01=c.a01)"
                Sqlstr = Sqlstr & " where  a.C01 between " & DB.sqlstr(byDayL, False) & " and " & DB.sqlstr(byDayR, False) & ""
                If byinWH.Trim = "" Then
                Else
                    ' A transfer whose a.C02 is X and whose a.C03 is Y counts in 調出數量 when byinWH
                    ' is X, and in 調入數量 when byinWH is Y.
                    Sqlstr = Sqlstr & " and a.C03=" & DB.sqlstr(byinWH, False)
                End If
                Sqlstr = Sqlstr & " and b.C02<>0 "
                If Fun_Days.Trim(byinComboType) <> "" Then
                    Sqlstr = Sqlstr & String.Format(" and c.C04 in ({0})", byinComboType)
                End If
                If bytxtKW <> "" Then
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "and(", "c.C01", bytxtKW)
                    Sqlstr = Sqlstr & fun_TQL.Ft_Like(DB, "or", "c.A01", bytxtKW) & ")"
                End If
                ' Same item-only grouping as the first pass, so each item gets at most one
                ' incoming row.
                Sqlstr = Sqlstr & " Group by b.C01,c.C01"
                DB.objCmd.CommandText = Sqlstr
                DB.objCmd.ExecuteNonQuery()
            End If
            ' With no box ticked, only the empty table is created, and True is still returned.
            Return True
        Catch ex As Exception
            ' The message comes from the first statement that threw. Nothing here drops
            ' prnItemSaleMoth before returning, so the table and any rows already inserted are
            ' left for the caller to deal with.
            referrMessage = Err.Description
            Return False
        End Try
    End Function



End Class

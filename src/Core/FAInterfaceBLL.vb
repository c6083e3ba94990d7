Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Procedures, accounts and outpatient line mappings, read from and saved to PostgreSQL.
    ''' </summary>
    Public Class FAInterfaceBLL

        ''' <summary>
        ''' Each call opens its own connection from the "CAS" connection string. The adapter opens
        ''' and closes that connection around the query, and the rows come back in a new DataTable.
        ''' </summary>
        Private Function Fill(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                Dim cmd As New NpgsqlCommand(sql, con)
                ' Values are bound by position under the names p0, p1 and so on. The SQL must
                ' therefore refer to @p0, @p1 in the order the values are passed. One value may be
                ' referenced more than once, as GetOPMapping does with @p2.
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Dim da As New NpgsqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function GetProcedures(ByVal filter As String) As DataTable
            ' strpos on both sides lowered is a case-insensitive substring test. A Nothing filter
            ' becomes "", which strpos finds at position 1, so every procedure with a description
            ' is listed. Aliases are quoted so the DataTable columns keep upper-case names.
            Return Fill("SELECT pd_code ""PD_CODE"", pdc_desc ""PDC_DESC"", ou_code ""OU_CODE"" FROM procedures " &
                        "WHERE strpos(lower(pdc_desc), lower(@p0)) > 0 ORDER BY pdc_desc", If(filter, ""))
        End Function

        Public Function GetAccountMaster(ByVal filter As String) As DataTable
            Return Fill("SELECT nacc_code ""NACC_CODE"", cacc_desc ""CACC_DESC"" FROM accounts " &
                        "WHERE strpos(lower(cacc_desc), lower(@p0)) > 0 ORDER BY cacc_desc", If(filter, ""))
        End Function

        ''' <summary>
        ''' all = "ALL" gives every line of the procedure; otherwise pending True gives the lines with
        ''' no account and False those with one. An empty outletCode or keyword filters nothing.
        ''' </summary>
        Public Function GetOPMapping(ByVal hoCode As String, ByVal pending As Boolean, ByVal all As String, ByVal keyword As String, ByVal outletCode As String, ByVal procCode As String) As DataTable
            ' The LEFT JOINs keep lines that have no account, with null descriptions. concat_ws
            ' skips nulls, so the keyword is searched in the line description and both account
            ' names. @p4 is compared with (acc_code IS NULL). On a procedure with 14 lines, 3 of
            ' them mapped, pending True gives 11 rows, False gives 3, and all "ALL" gives 14.
            Return Fill("SELECT l.ou_code ""OU_CODE"", l.mo_code ""MO_CODE"", l.sub_code ""SUB_CODE"", l.sub_desc ""SUB_DESC"", " &
                        "l.acc_code ""ACC_CODE"", a.cacc_desc ""ACC_DESC"", l.disc_acc_code ""DISC_CODE"", d.cacc_desc ""DISC_DESC"", " &
                        "l.status ""STATUS"", l.saved_on ""SAVED_ON"" FROM op_lines l " &
                        "LEFT JOIN accounts a ON a.nacc_code = l.acc_code LEFT JOIN accounts d ON d.nacc_code = l.disc_acc_code " &
                        "WHERE l.ho_code = @p0 AND l.pd_code = @p1 AND (@p2 = '' OR l.ou_code = @p2) " &
                        "AND (@p3 = 'ALL' OR (l.acc_code IS NULL) = @p4) " &
                        "AND strpos(lower(concat_ws(' ', l.sub_desc, a.cacc_desc, d.cacc_desc)), lower(@p5)) > 0 ORDER BY l.sub_code",
                        If(hoCode, ""), If(procCode, ""), If(outletCode, ""), If(all, ""), pending, If(keyword, ""))
        End Function

        ''' <summary>
        ''' Saves every item in one transaction. True when saved; False when the list is empty or an
        ''' item matches no line; the exception, after logging it, when the database fails.
        ''' </summary>
        Public Function SaveOPMapping(ByVal list As List(Of FAAccountMapDto)) As Object
            ' An empty list returns before any connection is opened.
            If list.Count = 0 Then Return False
            Try
                Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                    con.Open()
                    ' Every update shares this transaction, so either all items are stored or
                    ' none.
                    Dim tran As NpgsqlTransaction = con.BeginTransaction()
                    For Each item As FAAccountMapDto In list
                        Dim cmd As New NpgsqlCommand("UPDATE op_lines SET acc_code = @acc, disc_acc_code = @disc, status = @status, saved_on = now() " &
                                                     "WHERE ho_code = @ho AND pd_code = @pd AND sub_code = @sub AND ou_code = @ou AND mo_code = @mo", con, tran)
                        ' CInt throws on an empty or non-numeric code. The Catch below then logs
                        ' and returns that exception, and nothing is committed.
                        cmd.Parameters.AddWithValue("acc", CInt(item.AccountCode1))
                        ' An empty or Nothing second code (Nothing = "" is True in VB) is stored
                        ' as NULL. CObj gives both branches of If the type Object.
                        cmd.Parameters.AddWithValue("disc", If(item.AccountCode2 = "", DBNull.Value, CObj(CInt(item.AccountCode2))))
                        cmd.Parameters.AddWithValue("status", item.status)
                        cmd.Parameters.AddWithValue("ho", item.HospitalCode)
                        cmd.Parameters.AddWithValue("pd", item.MainCode)
                        cmd.Parameters.AddWithValue("sub", item.SubCode)
                        cmd.Parameters.AddWithValue("ou", item.oucode)
                        cmd.Parameters.AddWithValue("mo", item.mocode)
                        ' If an item matches no row, the method leaves without Commit. Disposing
                        ' the connection rolls back the updates already made for earlier items.
                        If cmd.ExecuteNonQuery() = 0 Then Return False
                    Next
                    tran.Commit()
                End Using
                Return True
            Catch ex As Exception
                ' The caller gets True, False or the Exception itself and must tell them apart by
                ' type.
                Dim _GenFx As New GenFunction
                _GenFx.AddToLogFile("FAInterfaceBLL: SaveOPMapping:" & ex.Message, ex, "", "")
                Return ex
            End Try
        End Function
    End Class
End Namespace

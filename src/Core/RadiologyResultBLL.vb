Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core
    Public Class RadiologyResultBLL
        ' The exam is found by its code where one is given, else by its type and description.
        Private Const ExamWhere As String = " WHERE CASE WHEN @p1 <> '' THEN e.pe_code::text = @p1 ELSE e.prc_code = @p0 AND e.pe_desc = @p2 END"

        ''' <summary>
        ''' row_number renumbers the rows 1, 2, 3 in slno order, even where the stored slno values
        ''' have gaps. Cancelled is always '0', and organ and procedure each appear twice: once as
        ''' display text and once as PO_CODE or PD_CODE. The inner join means an exam with no views
        ''' returns no rows.
        ''' </summary>
        Public Function GetRadiologyDetailsById(ByVal radType As String, ByVal peCode As String, ByVal description As String) As DataTable
            Return Db.Query("SELECT row_number() OVER (ORDER BY v.slno) AS Slno, v.organ AS Organ, v.position AS Position, v.procedure AS ProDescript, " &
                            "'0' AS Cancelled, v.total_views AS PON_TotalViews, v.allow_duplicate AS PEC_Allowduplicate, v.organ AS PO_CODE, " &
                            "v.procedure AS PD_CODE, e.pec_alias, e.pec_status, e.pe_code FROM radiology_exam e JOIN radiology_view v ON v.pe_code = e.pe_code" &
                            ExamWhere & " ORDER BY v.slno", radType, peCode, description)
        End Function

        ' The image is the type's: marks made on an older image are cleared to "0" when it changes.
        Public Function GetRadiologyFileName(ByVal peCode As String, ByVal description As String, ByVal radType As String) As DataTable
            ' The arguments are passed as radType, peCode, description rather than in the method's
            ' own parameter order, so that they line up with @p0 to @p2 in ExamWhere.
            Return Db.Query("SELECT t.prc_imagename AS pe_imagename, e.pec_coordinate FROM radiology_exam e JOIN radiology_type t ON t.prc_code = e.prc_code" &
                            ExamWhere, radType, peCode, description)
        End Function

        ''' <summary>
        ''' Saves the type, the exam and its views in one transaction. It returns True after the
        ''' commit. On any exception it logs and returns False, and because the Using block ends
        ''' without a commit, the uncommitted statements are not kept.
        ''' </summary>
        Public Function InsertRadiologyOrders(ByVal vo As RadiologyOrderingDto, ByVal items As List(Of RadiologyItem)) As Boolean
            Try
                Using con = Db.Connect(), tran = con.BeginTransaction()
                    ' Upserts the type by prc_code, and an empty file name is stored as NULL.
                    Db.Command(con, "INSERT INTO radiology_type VALUES (@p0, @p1, NULLIF(@p2, '')) ON CONFLICT (prc_code) DO UPDATE SET prc_desc = @p1, prc_imagename = NULLIF(@p2, '')",
                               {vo.RadType, vo.RadTypeDesc, vo.FileName}).ExecuteNonQuery()
                    ' The same array serves both branches: the insert uses @p0 to @p5, and the
                    ' update also matches the exam on @p6.
                    Dim exam() As Object = {vo.RadType, vo.Description, vo.Shortname, vo.Status, vo.Coords, vo.User, vo.PECode}
                    Dim peCode As Integer
                    ' An empty PECode means a new exam, and its generated pe_code comes back
                    ' through RETURNING. Otherwise the existing exam is updated, and its code
                    ' comes back the same way.
                    If vo.PECode = "" Then
                        peCode = Db.Command(con, "INSERT INTO radiology_exam (prc_code, pe_desc, pec_alias, pec_status, pec_coordinate, pe_user) VALUES (@p0, @p1, @p2, @p3, @p4, @p5) RETURNING pe_code", exam).ExecuteScalar()
                    Else
                        peCode = Db.Command(con, "UPDATE radiology_exam SET prc_code = @p0, pe_desc = @p1, pec_alias = @p2, pec_status = @p3, pec_coordinate = @p4, pe_user = @p5 WHERE pe_code::text = @p6 RETURNING pe_code", exam).ExecuteScalar()
                    End If
                    ' With ClearPos "Y", the marks on every other exam of the same type are reset
                    ' to '0', while this exam keeps the coordinates it was just given.
                    If vo.ClearPos = "Y" Then
                        Db.Command(con, "UPDATE radiology_exam SET pec_coordinate = '0' WHERE prc_code = @p0 AND pe_code <> @p1", {vo.RadType, peCode}).ExecuteNonQuery()
                    End If
                    ' Views are replaced as a whole: all old rows are deleted, then the list is
                    ' inserted with slno 1, 2, 3 taken from each item's list position. An empty
                    ' list leaves the exam with no views.
                    Db.Command(con, "DELETE FROM radiology_view WHERE pe_code = @p0", {peCode}).ExecuteNonQuery()
                    For i As Integer = 0 To items.Count - 1
                        Db.Command(con, "INSERT INTO radiology_view VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                   {peCode, i + 1, items(i).OrganCode, items(i).PositionCode, items(i).ProcedureDesc, items(i).TotalViews, items(i).DuplicateAllow}).ExecuteNonQuery()
                    Next
                    ' The commit is reached only after every statement before it has succeeded.
                    tran.Commit()
                End Using
                Return True
            Catch ex As Exception
                Dim objgenfunction As New GenFunction
                objgenfunction.AddToLogFile("Method : InsertRadiologyOrders , Exception: " & ex.Message, ex, "", vo.User)
                Return False
            End Try
        End Function

        ' False where an order exists for the view; else deletes it (a view never saved matches nothing).
        Public Function DeleteRecord(ByVal peCode As String, ByVal pdCode As String, ByVal poCode As String) As Boolean
            ' Only the exam code and the procedure code are checked, so an order for that
            ' procedure blocks removal whatever the organ.
            If Db.Query("SELECT 1 FROM radiology_order WHERE pe_code::text = @p0 AND pd_code = @p1", peCode, pdCode).Rows.Count > 0 Then
                Return False
            End If
            Using con = Db.Connect()
                ' Runs outside any transaction, and the method returns True even when no row
                ' matched.
                Db.Command(con, "DELETE FROM radiology_view WHERE pe_code::text = @p0 AND procedure = @p1 AND organ = @p2", {peCode, pdCode, poCode}).ExecuteNonQuery()
            End Using
            Return True
        End Function
    End Class
End Namespace

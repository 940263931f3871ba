Namespace Cylaza.Sysatro.CAS.Core
    Public Class GraphicalRadiologyBLL
        Public Function GetRadiologyType(ByVal radType As String) As DataTable
            Return Db.Query("SELECT prc_code, prc_desc, prc_imagename FROM radiology_type WHERE prc_code = @p0", radType)
        End Function

        ' "Y|<image>" while no order exists for any exam of the type (its image may change), else "N|<image>".
        Public Function CheckdataExist(ByVal radType As String) As String
            Return Db.Query("SELECT CASE WHEN EXISTS (SELECT 1 FROM radiology_order o JOIN radiology_exam e ON e.pe_code = o.pe_code WHERE e.prc_code = @p0) " &
                            "THEN 'N' ELSE 'Y' END || '|' || COALESCE((SELECT prc_imagename FROM radiology_type WHERE prc_code = @p0), '')", radType).Rows(0)(0)
        End Function
    End Class
End Namespace

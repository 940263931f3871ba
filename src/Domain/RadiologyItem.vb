Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' One view row of an exam. InsertRadiologyOrders stores each item with its list position as
    ''' slno.
    ''' </summary>
    Public Class RadiologyItem
        Public Property OrganCode As String
        Public Property PositionCode As String
        Public Property ProcedureDesc As String
        Public Property TotalViews As Long
        Public Property DuplicateAllow As String
    End Class
End Namespace

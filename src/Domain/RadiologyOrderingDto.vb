Namespace Cylaza.Sysatro.CAS.Domain
    ''' <summary>
    ''' Form values for saving an exam. An empty PECode inserts, ClearPos "Y" resets other exams'
    ''' marks, and an empty FileName stores a NULL image name.
    ''' </summary>
    Public Class RadiologyOrderingDto
        Public Property Description As String
        Public Property Shortname As String
        Public Property RadType As String
        Public Property Status As String
        Public Property RadTypeDesc As String
        Public Property User As String
        Public Property Coords As String
        Public Property ClearPos As String
        Public Property FileName As String
        Public Property PECode As String
    End Class
End Namespace

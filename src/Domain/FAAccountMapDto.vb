Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' One outpatient line's account mapping, as btSave_Click gathers it from a grid row.
    ''' </summary>
    Public Class FAAccountMapDto
        Public Property AccountCode1 As String
        Public Property AccountCode2 As String
        Public Property status As String
        Public Property oucode As String
        Public Property mocode As String
        Public Property SubCode As String
        Public Property HospitalCode As String
        Public Property MainCode As String
    End Class
End Namespace

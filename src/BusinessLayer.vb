' The attribute on the requisition method runs the business-unit check first, so the trace line
' records only authorized calls.
Imports System.Diagnostics

Public Class BusinessLayer

    <AOPSecurity.ValidateBusinessUnit> _
    Public Shared Sub CreateRequisiton(ByVal BusinessUnit As String)
        Dim msg As String = "Requisition Authorized for {0} in business unit {1}"
        Trace.WriteLine(String.Format(msg, My.User.CurrentPrincipal.Identity.Name, BusinessUnit))
    End Sub

End Class

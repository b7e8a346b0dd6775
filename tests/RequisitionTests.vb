Imports System.Security.Principal
Imports System.Threading
Imports OnMethodBoundaryAspect_Demo
Imports Xunit

Public Class RequisitionTests

    ' Signs UserName in, runs the action and returns what it traced.
    Private Shared Function Traced(UserName As String, action As Action) As String
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity(UserName), Nothing)
        Dim writer As New IO.StringWriter
        Dim listener As New TextWriterTraceListener(writer)
        Trace.Listeners.Add(listener)
        Try
            action()
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        Return writer.ToString()
    End Function

    <Fact>
    Public Sub AuthorizedRequisitionRunsTheBody()
        Assert.Equal("Requisition Authorized for Allan.Accountant in business unit Accounting" & Environment.NewLine,
                     Traced("Allan.Accountant", Sub() BusinessLayer.CreateRequisiton("Accounting")))
    End Sub

End Class

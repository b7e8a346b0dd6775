Imports System.Security
Imports System.Security.Principal
Imports System.Threading
Imports OnMethodBoundaryAspect_Demo
Imports Xunit

Public Class RequisitionTests

    ' Signs UserName in, runs the action and returns what it traced; refused gets its SecurityException.
    Private Shared Function Traced(UserName As String, action As Action, Optional ByRef refused As SecurityException = Nothing) As String
        ' The principal is set on the running thread with no roles before the action runs, so any
        ' code that reads Thread.CurrentPrincipal during the action sees UserName.
        Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity(UserName), Nothing)
        Dim writer As New IO.StringWriter
        Dim listener As New TextWriterTraceListener(writer)
        ' The listener is added only for this call and removed in Finally, so one test's traces
        ' never leak into another's, even when the action throws.
        Trace.Listeners.Add(listener)
        Try
            action()
        Catch ex As SecurityException
            refused = ex
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        ' Whatever was traced before a refusal is still returned, so an empty string shows that
        ' nothing was traced at all.
        Return writer.ToString()
    End Function

    <Fact>
    Public Sub StartAuthorizesTomThenRefusesAllan()
        Dim refused As SecurityException = Nothing
        Assert.Equal("Requisition Authorized for Tom.Talker in business unit Sales" & Environment.NewLine,
                     Traced("", AddressOf Module1.Main, refused))
        Assert.Equal("User: Allan.Accountant is not authorized to requisition for business unit: Sales", refused?.Message)
    End Sub

    <Fact>
    Public Sub AuthorizedRequisitionRunsTheBody()
        Assert.Equal("Requisition Authorized for Allan.Accountant in business unit Accounting" & Environment.NewLine,
                     Traced("Allan.Accountant", Sub() BusinessLayer.CreateRequisiton("Accounting")))
    End Sub

    <Fact>
    Public Sub OtherBusinessUnitIsRefusedBeforeTheBody()
        Dim refused As SecurityException = Nothing
        ' An empty trace together with a refusal shows that the check stops the call before the
        ' body traces anything.
        Assert.Equal("", Traced("Tom.Talker", Sub() BusinessLayer.CreateRequisiton("Accounting"), refused))
        Assert.Equal("User: Tom.Talker is not authorized to requisition for business unit: Accounting", refused?.Message)
    End Sub

    <Theory>
    <InlineData("Joe.Unknown", "User Joe.Unknown Not Found in Users Security Table")>
    <InlineData("", "Unauthenticated User")>
    Public Sub UnknownOrUnauthenticatedUserIsRefused(UserName As String, message As String)
        Dim refused As SecurityException = Nothing
        Assert.Equal("", Traced(UserName, Sub() BusinessLayer.CreateRequisiton("Sales"), refused))
        Assert.Equal(message, refused?.Message)
    End Sub

End Class

' Runs one Sales requisition under each of two identities to show the check passing and then
' failing.
Imports System.Console
Imports System.Security.Principal

Module Module1

    Sub Main()
        My.User.CurrentPrincipal = CreatePrincipal("Tom.Talker")
        BusinessLayer.CreateRequisiton("Sales")
        My.User.CurrentPrincipal = CreatePrincipal("Allan.Accountant")
        ' This call throws a SecurityException, since this user's stored unit is Accounting.
        BusinessLayer.CreateRequisiton("Sales")

    End Sub
    Private Function CreatePrincipal(ByVal UserName As String) As GenericPrincipal
        Dim identity As New GenericIdentity(UserName)
        Return New GenericPrincipal(identity, Nothing)
    End Function
End Module

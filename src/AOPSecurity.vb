' Checks callers before a decorated method body runs: the current user must be authenticated, be
' listed in UserSecurity.Users, and pass a BusinessUnit argument equal to their stored unit, or
' else a SecurityException is thrown.
Imports PostSharp.Aspects
Imports System.Reflection

<Serializable()> _
Public Class AOPSecurity

    'AOP: Aspect-Oriented Programming

    <Serializable()> _
    Public Class ValidateBusinessUnitAttribute
        Inherits OnMethodBoundaryAspect

        Public Overrides Sub OnEntry(ByVal args As MethodExecutionArgs)

            If My.User.IsAuthenticated = False Then
                Throw New Security.SecurityException("Unauthenticated User")
            End If

            Dim UserName = My.User.CurrentPrincipal.Identity.Name

            ' FirstOrDefault gives Nothing for an unknown name, which leads to the not-found
            ' exception below.
            Dim user = (From u In UserSecurity.Users Where u.UserName = UserName).FirstOrDefault

            If Not IsNothing(user) Then
                If Not args.Method.IsConstructor Then
                    Dim method = DirectCast(args.Method, MethodInfo)
                    ' The argument is read by this parameter's position, so the target method
                    ' needs a parameter named exactly BusinessUnit.
                    Dim p = (From param In method.GetParameters Where param.Name = "BusinessUnit").First

                    If Not IsNothing(p) Then
                        Dim businessUnit As String = args.Arguments.GetArgument(p.Position)

                        ' Example: Allan.Accountant is stored as Accounting, so passing Sales
                        ' fails here, while Tom.Talker with Sales passes.
                        If businessUnit <> user.BusinessUnit Then
                            Dim msg As String = "User: {0} is not authorized to requisition for business unit: {1}"
                            Throw New Security.SecurityException(String.Format(msg, UserName, businessUnit))
                        End If
                    End If
                End If
            Else
                Throw New Security.SecurityException(String.Format("User {0} Not Found in Users Security Table", UserName))
            End If

        End Sub

        Public Overrides Sub RuntimeInitialize(ByVal method As System.Reflection.MethodBase)
            ' Fills the list when it is still Nothing, so the lookup in OnEntry has data to
            ' search.
            If IsNothing(UserSecurity.Users) Then
                UserSecurity.PopulateUserSecurity()
            End If

        End Sub

    End Class
End Class

' Stand-in for PostSharp's post-compiler, run by Fody at build time, for the members this
' project uses: at the entry of each method that carries an OnMethodBoundaryAspect, the aspect
' (read once from the method's own attribute) gets RuntimeInitialize once, then OnEntry.
Imports Fody
Imports Mono.Cecil
Imports Mono.Cecil.Cil

Public Class ModuleWeaver
    Inherits BaseModuleWeaver

    Public Overrides Function GetAssembliesForScanning() As IEnumerable(Of String)
        Return {"mscorlib", "PostSharp"}
    End Function

    Public Overrides Sub Execute()
        For Each type In ModuleDefinition.GetTypes().ToList()
            For Each method In type.Methods.Where(Function(m) m.HasBody)
                For Each attribute In method.CustomAttributes.Reverse()
                    If IsBoundaryAspect(attribute.AttributeType.Resolve()) Then Weave(type, method, attribute.AttributeType)
                Next
            Next
        Next
    End Sub

    Private Function IsBoundaryAspect(type As TypeDefinition) As Boolean
        While type IsNot Nothing
            If type.FullName = "PostSharp.Aspects.OnMethodBoundaryAspect" Then Return True
            type = type.BaseType?.Resolve()
        End While
        Return False
    End Function

    Private Function Import(typeName As String, methodName As String, Optional parameterCount As Integer = 1) As MethodReference
        Return ModuleDefinition.ImportReference(FindTypeDefinition(typeName).Methods.First(
            Function(m) m.Name = methodName AndAlso m.Parameters.Count = parameterCount AndAlso Not m.HasGenericParameters))
    End Function

    ' Puts the aspect's calls before the first instruction of the body.
    Private Sub Weave(type As TypeDefinition, method As MethodDefinition, aspectType As TypeReference)
        Dim aspect As New FieldDefinition("<>aspect" & type.Fields.Count, FieldAttributes.Private Or FieldAttributes.Static, aspectType)
        type.Fields.Add(aspect)
        Dim methodBase As New VariableDefinition(ModuleDefinition.ImportReference(FindTypeDefinition("System.Reflection.MethodBase")))
        method.Body.Variables.Add(methodBase)
        Dim il = method.Body.GetILProcessor()
        Dim first = method.Body.Instructions.First()
        Dim ready = il.Create(OpCodes.Ldsfld, aspect)
        Dim code As New List(Of Instruction) From {
            il.Create(OpCodes.Ldtoken, method), il.Create(OpCodes.Ldtoken, type),
            il.Create(OpCodes.Call, Import("System.Reflection.MethodBase", "GetMethodFromHandle", 2)),
            il.Create(OpCodes.Stloc, methodBase),
            il.Create(OpCodes.Ldsfld, aspect), il.Create(OpCodes.Brtrue, ready),
            il.Create(OpCodes.Ldloc, methodBase),
            il.Create(OpCodes.Ldtoken, aspectType), il.Create(OpCodes.Call, Import("System.Type", "GetTypeFromHandle")),
            il.Create(OpCodes.Ldc_I4_0),
            il.Create(OpCodes.Callvirt, Import("System.Reflection.MemberInfo", "GetCustomAttributes", 2)),
            il.Create(OpCodes.Ldc_I4_0), il.Create(OpCodes.Ldelem_Ref), il.Create(OpCodes.Castclass, aspectType),
            il.Create(OpCodes.Dup), il.Create(OpCodes.Ldloc, methodBase),
            il.Create(OpCodes.Callvirt, Import("PostSharp.Aspects.MethodLevelAspect", "RuntimeInitialize")),
            il.Create(OpCodes.Stsfld, aspect),
            ready,
            If(method.IsStatic, il.Create(OpCodes.Ldnull), il.Create(OpCodes.Ldarg_0)),
            il.Create(OpCodes.Ldc_I4, method.Parameters.Count), il.Create(OpCodes.Newarr, TypeSystem.ObjectReference)}
        For Each parameter In method.Parameters
            code.AddRange({il.Create(OpCodes.Dup), il.Create(OpCodes.Ldc_I4, parameter.Index), il.Create(OpCodes.Ldarg, parameter),
                           il.Create(OpCodes.Box, parameter.ParameterType), il.Create(OpCodes.Stelem_Ref)})
        Next
        ' Only OnEntry is woven at the start of the body in this stub; PostSharp's
        ' OnMethodBoundaryAspect also has OnSuccess, OnException and OnExit called around the
        ' method body, and this stub never inserts any of those calls.
        code.AddRange({
            il.Create(OpCodes.Call, Import("PostSharp.Aspects.Arguments", "Create")),
            il.Create(OpCodes.Newobj, Import("PostSharp.Aspects.MethodExecutionArgs", ".ctor", 2)),
            il.Create(OpCodes.Dup), il.Create(OpCodes.Ldloc, methodBase),
            il.Create(OpCodes.Callvirt, Import("PostSharp.Aspects.MethodExecutionArgs", "set_Method")),
            il.Create(OpCodes.Callvirt, Import("PostSharp.Aspects.OnMethodBoundaryAspect", "OnEntry"))})
        For Each instruction In code
            il.InsertBefore(first, instruction)
        Next
    End Sub

End Class

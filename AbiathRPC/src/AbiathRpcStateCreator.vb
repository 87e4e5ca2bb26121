Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Threading

Public Class AbiathRpcStateCreator
    Dim RealState As Abiathar.Interop.IAbiatharState
    Sub New(WrapState As Abiathar.Interop.IAbiatharState)
        RealState = WrapState
    End Sub

    Function CreateStateWrapper() As Abiathar.Interop.IAbiatharState
        ' Create a new type derived from the type of RealState.
        Dim AsmName As New AssemblyName("AbiathRPC.Dynamic")
        Dim AsmBuilder As AssemblyBuilder = Thread.GetDomain().DefineDynamicAssembly(AsmName, AssemblyBuilderAccess.Run)
        Dim ModBuilder As ModuleBuilder = AsmBuilder.DefineDynamicModule("AbiathRPC.Dynamic.Module")
        Dim WrapperBuilder As TypeBuilder = ModBuilder.DefineType("RpcStateWrapper", TypeAttributes.Public)
        WrapperBuilder.AddInterfaceImplementation(GetType(Abiathar.Interop.IAbiatharState))
        WrapperBuilder.SetParent(RealState.GetType())

        Dim UnimplementedProcs As New Dictionary(Of String, MethodInfo)
        For Each m As MethodInfo In Me.GetType().GetMethods().Where(Function(mi As MethodInfo) mi.Name.StartsWith("Rpc"))
            UnimplementedProcs(m.Name) = m
        Next

        ' Add a field that stores the AbiathRpcStateCreator instance that created this.
        Dim CreatorField As FieldBuilder = WrapperBuilder.DefineField("StateCreator", Me.GetType(), FieldAttributes.Public)

        ' Construct the Rpc* functions.
        For Each Proc In UnimplementedProcs
            Dim ProcBuilder As MethodBuilder = WrapperBuilder.DefineMethod(Proc.Key, MethodAttributes.Public Or MethodAttributes.Virtual, Proc.Value.ReturnType, Proc.Value.GetParameters().Select(Function(p As ParameterInfo) p.ParameterType).ToArray())
            Dim ILGen As ILGenerator = ProcBuilder.GetILGenerator()
            ILGen.Emit(OpCodes.Ldarg_0) ' this
            ILGen.Emit(OpCodes.Ldfld, CreatorField) ' StateCreator
            For n = 1 To Proc.Value.GetParameters().Length
                ILGen.Emit(OpCodes.Ldarg, n) ' function args
            Next
            ILGen.Emit(OpCodes.Callvirt, Proc.Value)
            ILGen.Emit(OpCodes.Ret)
            Dim InterfaceMethod = GetType(Abiathar.Interop.IAbiatharState).GetMethod(Proc.Key.Substring(3))
            WrapperBuilder.DefineMethodOverride(ProcBuilder, InterfaceMethod)
        Next
        Dim WrapperType As Type = WrapperBuilder.CreateType()

        ' Instantiate the new wrapper object.
        Dim Wrapper As Object = WrapperType.GetConstructor(System.Type.EmptyTypes).Invoke(Nothing)

        ' Assign the originating AbiathRpcStateCreator instance to the wrapper.
        WrapperType.GetField("StateCreator").SetValue(Wrapper, Me)

        ' Spit out the wrapper object... As an Abiathar.Interop.IAbiatharState, after all.
        Return Wrapper
    End Function

    Sub RpcPushUndoStack(Action As Abiathar.Interop.IUndoableAction)
        ' All clients run the same types of actions locally and the original
        '  state should be pushed to the undo stack on the client.
        If Not AbiathRpcExtension.Instance.RpcConnected Then RealState.PushUndoStack(Action)
    End Sub

    Sub RpcMarkChangesMade()
        If Not AbiathRpcExtension.Instance.RpcConnected Then
            RealState.MarkChangesMade()
        Else
            AbiathRpcExtension.Instance.SubmitUpdates()
            AbiathRpcExtension.Instance.ScanForLevelSetChanges()
            AbiathRpcExtension.Instance.SearchAndSubmitTileinfoChanges()
        End If
    End Sub
End Class

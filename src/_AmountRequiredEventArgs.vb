''' <summary>
''' Has no members, as AmountRequiredEventArgs has none.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("6F1D3A52-8C47-4E2B-9A61-2B7C5E0D4F13")> Public Interface _AmountRequiredEventArgs
End Interface

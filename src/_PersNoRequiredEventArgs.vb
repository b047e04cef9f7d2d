''' <summary>
''' Has no members, as PersNoRequiredEventArgs has none.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("A84E27C9-3B5F-4D61-8E02-7C19F6B3D5A8")> Public Interface _PersNoRequiredEventArgs
End Interface

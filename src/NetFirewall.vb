' Managed COM interop declarations: an INetFwMgr object exposes its policy through LocalPolicy,
' and that INetFwPolicy returns profiles either as CurrentProfile or by type through
' GetProfileByType.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

<ComImport>
<Guid("D46D2478-9AC9-4008-9DC7-5563CE5536CC")>
<ComVisible(True)>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<TypeLibType(4160S)>
Public Interface INetFwPolicy
    <DispId(1)> ReadOnly Property CurrentProfile() As INetFwProfile
    ''' <summary>
    ''' With no method body, calls are routed through the COM binding, and on a dual interface each
    ''' DispId must match the server's dispatch ID for late-bound calls to reach the right member.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)>
    <DispId(2)>
    Function GetProfileByType(<[In]()> ByVal profileType As NET_FW_PROFILE_TYPE_) As <MarshalAs(UnmanagedType.Interface)> INetFwProfile
End Interface

<ComImport>
<Guid("F7898AF5-CAC4-4632-A2EC-DA06E5111AF2")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<ComVisible(True)>
<TypeLibType(4160S)>
Public Interface INetFwMgr

    <DispId(1)> ReadOnly Property LocalPolicy() As INetFwPolicy
    <DispId(2)> ReadOnly Property CurrentProfileType() As NET_FW_PROFILE_TYPE_
    <MethodImpl(MethodImplOptions.InternalCall)>
    <DispId(3)> Sub RestoreDefaults()
End Interface

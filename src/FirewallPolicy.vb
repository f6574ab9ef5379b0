Imports System.Runtime.InteropServices

''' <summary>
''' Members after DOMAIN are numbered implicitly: STANDARD = 1, CURRENT = 2, MAX = 3. These are
''' plain numbers, not the bit flags of NET_FW_PROFILE_TYPE2_, so a value of one enum must not be
''' passed where the other is expected.
''' </summary>
Public Enum NET_FW_PROFILE_TYPE_
    NET_FW_PROFILE_DOMAIN = 0
    NET_FW_PROFILE_STANDARD
    NET_FW_PROFILE_CURRENT
    ''' <summary>
    ''' MAX is one past the last profile value and names no profile.
    ''' </summary>
    NET_FW_PROFILE_TYPE_MAX
End Enum

''' <summary>
''' Members are bit flags and can be combined with Or. For example, DOMAIN Or PUBLIC = 1 Or 4 = 5
''' selects those two profiles. CurrentProfileTypes returns such a mask, and the profileTypesBitmask
''' arguments take one.
''' </summary>
Public Enum NET_FW_PROFILE_TYPE2_
    NET_FW_PROFILE2_DOMAIN = 1
    NET_FW_PROFILE2_PRIVATE = 2
    NET_FW_PROFILE2_PUBLIC = 4
    ''' <summary>
    ''' ALL is Int32.MaxValue (&amp;H7FFFFFFF), so every bit except the sign bit is set, which
    ''' covers the flags 1, 2 and 4.
    ''' </summary>
    NET_FW_PROFILE2_ALL = 2147483647
End Enum

''' <summary>
''' Implicit numbering gives GP_OVERRIDE = 1 and INBOUND_BLOCKED = 2, so inserting a member would
''' shift the meaning of the values LocalPolicyModifyState returns.
''' </summary>
Public Enum NET_FW_MODIFY_STATE_
    NET_FW_MODIFY_STATE_OK = 0
    NET_FW_MODIFY_STATE_GP_OVERRIDE
    NET_FW_MODIFY_STATE_INBOUND_BLOCKED
End Enum
'=========================================================================================================================
'  http://msdn.microsoft.com/en-us/library/windows/desktop/aa366422(v=vs.85).aspx
'=========================================================================================================================

<ComImport(),
 TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable),
 InterfaceType(ComInterfaceType.InterfaceIsDual),
 Guid("174A0DDA-E9F9-449D-993B-21AB667CA456"),
 ComVisible(True)>
Public Interface INetFwProfile
    ' INetFwProfile methods
    'virtual /* [helpstring][id] */ HRESULT STDMETHODCALLTYPE get_Type( & NET_FW_PROFILE_TYPE_ * type) = 0;
    <DispId(1)>
    ReadOnly Property Type As NET_FW_PROFILE_TYPE_

    'virtual /* [helpstring][propget][id] */ HRESULT STDMETHODCALLTYPE get_FirewallEnabled( & VARIANT_BOOL * enabled) = 0;
    '/* [helpstring][propput][id] */ HRESULT STDMETHODCALLTYPE put_FirewallEnabled(/*[in]*/ VARIANT_BOOL enabled) = 0;
    <DispId(2)>
    Property FirewallEnabled() As Boolean

    'virtual /* [helpstring][propget][id] */ HRESULT STDMETHODCALLTYPE get_ExceptionsNotAllowed( & VARIANT_BOOL * notAllowed) = 0;
    '/* [helpstring][propput][id] */ HRESULT STDMETHODCALLTYPE put_ExceptionsNotAllowed(/*[in]*/ VARIANT_BOOL notAllowed) = 0;
    <DispId(3)>
    Property ExceptionsNotAllowed() As Boolean

    'virtual /* [helpstring][propget][id] */ HRESULT STDMETHODCALLTYPE get_NotificationsDisabled( & VARIANT_BOOL * disabled) = 0;
    '/* [helpstring][propput][id] */ HRESULT STDMETHODCALLTYPE put_NotificationsDisabled(/*[in]*/ VARIANT_BOOL disabled) = 0;
    <DispId(4)>
    Property NotificationsDisabled() As Boolean

    'virtual /* [helpstring][propget][id] */ HRESULT STDMETHODCALLTYPE get_UnicastResponsesToMulticastBroadcastDisabled( & VARIANT_BOOL * disabled) = 0;
    '/* [helpstring][propput][id] */ HRESULT STDMETHODCALLTYPE put_UnicastResponsesToMulticastBroadcastDisabled(/*[in]*/ VARIANT_BOOL disabled) = 0;
    <DispId(5)>
    Property UnicastResponsesToMulticastBroadcastDisabled() As Boolean


End Interface


''' <summary>
''' For an imported interface, the order of members sets the vtable slot each early-bound call uses,
''' and DispId sets the id of late-bound calls. Members and ids follow netfw.idl, ids 1 to 15 in
''' order, so none may be left out or moved.
''' </summary>
<ComImport(),
 TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable),
 InterfaceType(ComInterfaceType.InterfaceIsDual),
 Guid("98325047-C671-4174-8D81-DEFCD3F03186"),
 ComVisible(True)>
Public Interface INetFwPolicy2

    ' INetFwPolicy2 methods
    '/* [helpstring][id][propget] */ HRESULT get_CurrentProfileTypes([out, retval] long* profileTypesBitmask) = 0;
    <DispId(1)>
    ReadOnly Property CurrentProfileTypes As Integer
    '/* [helpstring][id][propget] */ HRESULT get_FirewallEnabled([in] NET_FW_PROFILE_TYPE2_ profileType, [out, retval] VARIANT_BOOL *enabled) = 0;
    '/* [helpstring][id][propput] */ HRESULT put_FirewallEnabled([in] NET_FW_PROFILE_TYPE2_ profileType, [in] VARIANT_BOOL enabled) = 0;
    <DispId(2)>
    Default Property FirewallEnabled(profileType As NET_FW_PROFILE_TYPE2_) As Boolean
    '/* [helpstring][id][propget] */ HRESULT get_ExcludedInterfaces( [in] NET_FW_PROFILE_TYPE2_ profileType, [out, retval] VARIANT* interfaces) = 0;
    '/* [helpstring][id][propput] */ HRESULT put_ExcludedInterfaces( [in] NET_FW_PROFILE_TYPE2_ profileType, [in] VARIANT interfaces) = 0;
    <DispId(3)>
    Property ExcludedInterfaces(profileType As NET_FW_PROFILE_TYPE2_) As Object

    '/* [helpstring][id][propget] */ HRESULT get_BlockAllInboundTraffic([in] NET_FW_PROFILE_TYPE2_ profileType, [out, retval] VARIANT_BOOL* block) = 0;
    '/* [helpstring][id][propput] */ HRESULT put_BlockAllInboundTraffic([in] NET_FW_PROFILE_TYPE2_ profileType, [in] VARIANT_BOOL block) = 0;
    <DispId(4)>
    Property BlockAllInboundTraffic(profileType As NET_FW_PROFILE_TYPE2_) As Boolean

    '/* [helpstring][id][propget] */ HRESULT get_NotificationsDisabled([in] NET_FW_PROFILE_TYPE2_ profileType, [out, retval] VARIANT_BOOL* disable) = 0;
    '/* [helpstring][id][propput] */ HRESULT put_NotificationsDisabled([in] NET_FW_PROFILE_TYPE2_ profileType, [in] VARIANT_BOOL disable) = 0;
    <DispId(5)>
    Property NotificationsDisabled(profileType As NET_FW_PROFILE_TYPE2_) As Boolean

    '/* [helpstring][id][propget] */ HRESULT get_UnicastResponsesToMulticastBroadcastDisabled([in] NET_FW_PROFILE_TYPE2_ profileType, [out, retval] VARIANT_BOOL* disable) = 0;
    '/* [helpstring][id][propput] */ HRESULT put_UnicastResponsesToMulticastBroadcastDisabled([in] NET_FW_PROFILE_TYPE2_ profileType, [in] VARIANT_BOOL disable) = 0;
    <DispId(6)>
    Property UnicastResponsesToMulticastBroadcastDisabled(profileType As NET_FW_PROFILE_TYPE2_) As Boolean

    '/* [helpstring][id][propget] */ HRESULT get_Rules([out, retval] INetFwRules** rules) = 0;
    <DispId(7)>
    ReadOnly Property Rules As <MarshalAs(UnmanagedType.Interface)> Object

    '/* [helpstring][id][propget] */ HRESULT get_ServiceRestriction([out, retval] INetFwServiceRestriction** ServiceRestriction) = 0;
    <DispId(8)>
    ReadOnly Property ServiceRestriction As <MarshalAs(UnmanagedType.Interface)> Object

    '/* [helpstring][id] */ HRESULT EnableRuleGroup([in] long profileTypesBitmask, [in] BSTR group, [in] VARIANT_BOOL enable) = 0;
    <DispId(9)>
    Sub EnableRuleGroup(<[In]> profileTypesBitmask As Int32,
                              <[In]> <MarshalAs(UnmanagedType.BStr)> group As String,
                              <[In]> enable As Boolean)

    '/* [helpstring][id] */ HRESULT IsRuleGroupEnabled([in] long profileTypesBitmask, [in] BSTR group, [out, retval] VARIANT_BOOL* enabled) = 0;
    <DispId(10)>
    Function IsRuleGroupEnabled(<[In]> profileTypesBitmask As Int32,
                                <[In]> <MarshalAs(UnmanagedType.BStr)> group As String) As Boolean

    ' Local policy modification interface
    '/* [helpstring][id] */ HRESULT RestoreLocalFirewallDefaults() = 0;
    <DispId(11)>
    Sub RestoreLocalFirewallDefaults()

    '/* [helpstring][id][propget] */ HRESULT get_DefaultInboundAction([in] NET_FW_PROFILE_TYPE2_ profileType, [out, retval] NET_FW_ACTION_* action) = 0;
    '/* [helpstring][id][propput] */ HRESULT put_DefaultInboundAction([in] NET_FW_PROFILE_TYPE2_ profileType, [in] NET_FW_ACTION_ action) = 0;
    <DispId(12)>
    Property DefaultInboundAction(profileType As NET_FW_PROFILE_TYPE2_) As Integer

    '/* [helpstring][id][propget] */ HRESULT get_DefaultOutboundAction([in] NET_FW_PROFILE_TYPE2_ profileType, [out, retval] NET_FW_ACTION_* action) = 0;
    '/* [helpstring][id][propput] */ HRESULT put_DefaultOutboundAction([in] NET_FW_PROFILE_TYPE2_ profileType, [in] NET_FW_ACTION_ action) = 0;
    <DispId(13)>
    Property DefaultOutboundAction(profileType As NET_FW_PROFILE_TYPE2_) As Integer

    '/* [helpstring][id][propget] */ HRESULT get_IsRuleGroupCurrentlyEnabled([in] BSTR group, [out, retval] VARIANT_BOOL* enabled) = 0;
    <DispId(14)>
    ReadOnly Property IsRuleGroupCurrentlyEnabled(group As String) As Boolean

    <DispId(15)>
    ReadOnly Property LocalPolicyModifyState As NET_FW_MODIFY_STATE_
End Interface

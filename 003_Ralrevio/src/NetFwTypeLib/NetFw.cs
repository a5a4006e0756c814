/*
 * Declares late-bound COM views of the Windows Firewall policy, rule and rule-collection objects,
 * plus enums for a rule's action and direction. The policy exposes its rule collection through
 * Rules, the collection takes new rules through Add and can be walked with foreach, and a rule's
 * settings are read or written through its properties. Every member is called through IDispatch by
 * the DispId it carries, so the DispIds, not the order of declaration, bind each member to the COM
 * object. Profile and protocol values travel as plain 32-bit ints, while action and direction use
 * the enums below.
 */
namespace NetFwTypeLib
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Only two policy properties are declared here, and both have only getters, so the policy can
    /// be read but not changed through this interface.
    /// </summary>
    [Guid("98325047-C671-4174-8D81-DEFCD3F03186"), ComImport, InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface INetFwPolicy2
    {
        /// <summary>
        /// Marshaled as a 32-bit int; the code declares no enum for its profile values.
        /// </summary>
        [DispId(1)]
        int CurrentProfileTypes { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.I4)]
        [DispId(1)]
        get; }
        /// <summary>
        /// Returns the rule collection as a COM interface pointer wrapped in INetFwRules.
        /// </summary>
        [DispId(7)]
        INetFwRules Rules { [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(7)]
        get; }
    }

    /// <summary>
    /// Each property repeats the same DispId on its get and set accessors, so both go to one
    /// dispatch member on the COM rule.
    /// </summary>
    [Guid("AF230D27-BABA-4E42-ACED-F524F22CFCE2"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComImport]
    public interface INetFwRule
    {
        [DispId(1)]
        string Name { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(1)]
        get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(1)]
        set; }
        /// <summary>
        /// The protocol is passed as a raw int, with no enum to limit its values.
        /// </summary>
        [DispId(5)]
        int Protocol { [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.I4)]
        get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(5)]
        set; }
        /// <summary>
        /// Carried as a BSTR, so the ports are one string rather than a list.
        /// </summary>
        [DispId(6)]
        string LocalPorts { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(6)]
        get; [DispId(6)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        set; }
        /// <summary>
        /// The setter's DispId is written as 0x0b, which is 11, the same as the getter's; the enum
        /// crosses as a 32-bit int.
        /// </summary>
        [DispId(11)]
        NET_FW_RULE_DIRECTION_ Direction { [DispId(11)]
        [return: MarshalAs(UnmanagedType.I4)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        get; [DispId(0x0b)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        set; }
        [DispId(13)]
        string InterfaceTypes { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(13)]
        get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(13)]
        set; }
        /// <summary>
        /// VariantBool marshals to the COM VARIANT_BOOL type rather than a 4-byte Win32 BOOL.
        /// </summary>
        [DispId(14)]
        bool Enabled { [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.VariantBool)]
        get; [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        set; }
        /// <summary>
        /// DispId 0x10 is 16; profiles are a raw int, like CurrentProfileTypes on the policy.
        /// </summary>
        [DispId(0x10)]
        int Profiles { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(0x10)]
        [return: MarshalAs(UnmanagedType.I4)]
        get; [DispId(0x10)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        set; }
        /// <summary>
        /// DispId 0x12 is 18; the value crosses as an int matching NET_FW_ACTION_.
        /// </summary>
        [DispId(0x12)]
        NET_FW_ACTION_ Action { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.I4)]
        [DispId(0x12)]
        get; [DispId(0x12)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        set; }
    }

    /// <summary>
    /// Derives from IEnumerable so callers can use foreach over the rules.
    /// </summary>
    [ComImport, TypeLibType((short) 0x1080), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("9C4C6277-5027-441E-AFAE-CA1F542DA009")]
    public interface INetFwRules : IEnumerable
    {
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(2)]
        void Add([In, MarshalAs(UnmanagedType.Interface)] INetFwRule rule);
        /// <summary>
        /// DispId -4 is the standard COM new-enum member, and the custom marshaler turns the
        /// returned IEnumVARIANT into a managed IEnumerator; new hides the inherited IEnumerable
        /// method.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [DispId(-4)]
        new IEnumerator GetEnumerator();
    }

    /// <summary>
    /// TypeIdentifier makes this an embeddable, type-equivalent interop enum, so its numbers must
    /// match the COM values: block is 0, allow is 1, and MAX is one past the last real action.
    /// </summary>
    [TypeIdentifier("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_ACTION_")]
    public enum NET_FW_ACTION_
    {
        NET_FW_ACTION_ALLOW = 1,
        NET_FW_ACTION_BLOCK = 0,
        NET_FW_ACTION_MAX = 2
    }

    /// <summary>
    /// Inbound is 1 and outbound is 2, and MAX is one past outbound; the order of declaration does
    /// not affect these values.
    /// </summary>
    [TypeIdentifier("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_RULE_DIRECTION_")]
    public enum NET_FW_RULE_DIRECTION_
    {
        NET_FW_RULE_DIR_IN = 1,
        NET_FW_RULE_DIR_MAX = 3,
        NET_FW_RULE_DIR_OUT = 2
    }
}

/*
 * Declares fixed-size value types that mirror native C++ layouts. Each one has a single private
 * field, and StructLayout Size sets its true byte size. The five 8-byte types NativeHandle,
 * NativeCounter, NativeToken, NativeEntry and NativeSlot each add a static copy and a static
 * destroy method that only forward raw pointers to Module1 functions. The NativeBlock types carry
 * UnsafeValueType and sizes from 29 to 93 bytes. The NativeRecord types declare an int field
 * inside records of 12 to 84 bytes. Managed code never reads these fields by name; the types exist
 * to reserve and pass storage of an exact size.
 */
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

/// <summary>
/// Size = 8 matches the single long field exactly, so this struct has no padding.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal unsafe struct NativeHandle
{
    private long _value;

    /// <summary>
    /// Forwards both pointers unchanged to Module1.cla. Both must point at valid NativeHandle
    /// storage, since nothing here checks them.
    /// </summary>
    [SpecialName]
    public static void CopyHandle(NativeHandle* target, NativeHandle* source)
    {
        Module1.cla(target, source);
    }

    [SpecialName]
    public static void DestroyHandle(NativeHandle* target)
    {
        Module1.ckz(target);
    }
}

/// <summary>
/// Same 8-byte shape as NativeHandle but a separate type, so the two cannot be passed for each
/// other without a cast.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal unsafe struct NativeCounter
{
    private long _value;

    [SpecialName]
    public static void CopyCounter(NativeCounter* target, NativeCounter* source)
    {
        Module1.cmu(target, source);
    }

    [SpecialName]
    public static void DestroyCounter(NativeCounter* target)
    {
        Module1.cmt(target);
    }
}

[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal unsafe struct NativeToken
{
    private long _value;

    /// <summary>
    /// Forwards to Module1.cms. The caller supplies both pointers and owns their storage.
    /// </summary>
    [SpecialName]
    public static void CopyToken(NativeToken* target, NativeToken* source)
    {
        Module1.cms(target, source);
    }

    [SpecialName]
    public static void DestroyToken(NativeToken* target)
    {
        Module1.cmr(target);
    }
}

[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal unsafe struct NativeEntry
{
    private long _value;

    /// <summary>
    /// Forwards to Module1.ctl, in the same target, source order as CopyHandle.
    /// </summary>
    [SpecialName]
    public static void CopyEntry(NativeEntry* target, NativeEntry* source)
    {
        Module1.ctl(target, source);
    }

    [SpecialName]
    public static void DestroyEntry(NativeEntry* target)
    {
        Module1.ctk(target);
    }
}

[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal unsafe struct NativeSlot
{
    private long _value;

    /// <summary>
    /// Forwards to Module1.cud. DestroySlot below is its matching release, calling Module1.cuc.
    /// </summary>
    [SpecialName]
    public static void CopySlot(NativeSlot* target, NativeSlot* source)
    {
        Module1.cud(target, source);
    }

    [SpecialName]
    public static void DestroySlot(NativeSlot* target)
    {
        Module1.cuc(target);
    }
}

/// <summary>
/// Size = 29 makes the struct 29 bytes although only 8 are declared as the long field. The other 21
/// bytes are unnamed padding that managed code reaches only through pointers.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 29)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock29
{
    private long _value;
}

/// <summary>
/// The attribute order differs from NativeBlock29 but has no effect; the struct is 30 bytes: 8
/// declared and 22 padding.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 30)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock30
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 31)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock31
{
    private long _value;
}

/// <summary>
/// 32 bytes in all, so 24 bytes lie past the long field.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 32)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock32
{
    private long _value;
}

/// <summary>
/// The sizes do not form an unbroken run; for example, there is no 33-byte block between this
/// 34-byte one and NativeBlock32.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 34)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock34
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 35)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock35
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 36)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock36
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 37)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock37
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 38)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock38
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 39)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock39
{
    private long _value;
}

/// <summary>
/// 40 bytes: the long field plus 32 undeclared bytes.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 40)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock40
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 41)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock41
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 42)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock42
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 43)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock43
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 44)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock44
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 45)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock45
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 46)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock46
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 47)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock47
{
    private long _value;
}

/// <summary>
/// 49 bytes; the long field covers only offsets 0 through 7.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 49)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock49
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 50)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock50
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 51)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock51
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 52)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock52
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 54)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock54
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 55)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock55
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 56)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock56
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 57)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock57
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 58)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock58
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 59)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock59
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 60)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock60
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 61)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock61
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 62)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock62
{
    private long _value;
}

/// <summary>
/// 64 bytes in all, eight times the declared field.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 64)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock64
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 66)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock66
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 68)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock68
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 69)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock69
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 70)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock70
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 76)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock76
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 85)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock85
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 88)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock88
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 89)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock89
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 90)]
[NativeCppClass]
[UnsafeValueType]
internal struct NativeBlock90
{
    private long _value;
}

[StructLayout(LayoutKind.Sequential, Size = 91)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock91
{
    private long _value;
}

/// <summary>
/// The largest block here, 93 bytes, of which 85 are undeclared.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 93)]
[UnsafeValueType]
[NativeCppClass]
internal struct NativeBlock93
{
    private long _value;
}

/// <summary>
/// Unlike the blocks, the record types declare a 4-byte int and carry no UnsafeValueType. This one
/// is 20 bytes: 4 declared and 16 padding.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 20)]
[NativeCppClass]
internal struct NativeRecord20A
{
    private int _value;
}

[StructLayout(LayoutKind.Sequential, Size = 44)]
[NativeCppClass]
internal struct NativeRecord44A
{
    private int _value;
}

[StructLayout(LayoutKind.Sequential, Size = 12)]
[NativeCppClass]
internal struct NativeRecord12A
{
    private int _value;
}

/// <summary>
/// Same 20-byte size as NativeRecord20A but a distinct type, so each native layout keeps its own
/// identity.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 20)]
[NativeCppClass]
internal struct NativeRecord20B
{
    private int _value;
}

[StructLayout(LayoutKind.Sequential, Size = 28)]
[NativeCppClass]
internal struct NativeRecord28
{
    private int _value;
}

[StructLayout(LayoutKind.Sequential, Size = 36)]
[NativeCppClass]
internal struct NativeRecord36
{
    private int _value;
}

/// <summary>
/// 44 bytes, like NativeRecord44A; the int covers only the first 4.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 44)]
[NativeCppClass]
internal struct NativeRecord44B
{
    private int _value;
}

[StructLayout(LayoutKind.Sequential, Size = 52)]
[NativeCppClass]
internal struct NativeRecord52
{
    private int _value;
}

[StructLayout(LayoutKind.Sequential, Size = 76)]
[NativeCppClass]
internal struct NativeRecord76
{
    private int _value;
}

/// <summary>
/// Shares its 12-byte size with NativeRecord12A, leaving 8 bytes past the int.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 12)]
[NativeCppClass]
internal struct NativeRecord12B
{
    private int _value;
}

/// <summary>
/// The largest record, 84 bytes, with 80 of them beyond the declared int.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 84)]
[NativeCppClass]
internal struct NativeRecord84
{
    private int _value;
}

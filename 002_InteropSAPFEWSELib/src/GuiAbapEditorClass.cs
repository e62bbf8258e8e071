/*
 * Declares a managed wrapper for a COM editor component, so managed code can drive that component
 * as if it were an ordinary object. The class has no fields and no method bodies: the runtime
 * creates the COM object from the class GUID and forwards each member call to it, converting
 * strings, variants and interface pointers on the way in and out. The members fall into searches
 * that return other GUI objects, queries that return ints, strings or signed-byte flags, commands
 * that take ints or strings and return nothing, and paired setters and getters for editor options.
 * Any state between calls is kept by the COM object, not by this class.
 */
namespace Interop.SAPFEWSELib {

    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Because ClassInterfaceType.None is set, no class interface is generated for this type, so
    /// COM clients reach its members only through the two interfaces it implements. With ComImport
    /// and the Guid below, writing new GuiAbapEditorClass() makes the runtime create the COM object
    /// registered under that GUID; if no such class is registered, construction throws a
    /// COMException instead of returning an object.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("233B59C3-86C0-4A06-B5CD-27BBA95DA90B")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ComImport()]
    public class GuiAbapEditorClass : ISapAbapEditorTarget, GuiAbapEditor {

        /// <summary>
        /// Every member in this class follows this pattern: extern with InternalCall gives it no
        /// managed body, so the call goes straight to the COM object, and the DispId ties it to the
        /// matching member when called through IDispatch. Changing a DispId or a parameter list
        /// here would no longer line up with the COM type.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32024)]
        public virtual extern void SetFocus();

        /// <summary>
        /// Returns a signed byte rather than a bool, so C# callers must compare the result
        /// explicitly, for example against 0, because an sbyte cannot stand as a condition.
        /// InnerObject is marshalled as a VARIANT and, being Optional, may be left out by callers.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32039)]
        public virtual extern System.SByte Visualize(bool On, [Optional()] [MarshalAs(UnmanagedType.Struct)] object InnerObject);

        /// <summary>
        /// The string goes out as a BSTR, and a null managed string is passed as a null BSTR. The
        /// returned interface pointer comes back wrapped as a GuiCollection that forwards its own
        /// calls to the COM side.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(31194)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Interop.SAPFEWSELib.GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);

        /// <summary>
        /// Takes and returns nothing; any effect is only visible through later calls on the COM
        /// object.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32068)]
        public virtual extern void ShowContextMenu();

        /// <summary>
        /// Id is sent as a BSTR and the optional Raise as a VARIANT. A non-null result arrives as a
        /// GuiComponent wrapper, which callers usually cast to a more specific interface before
        /// use.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32029)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Interop.SAPFEWSELib.GuiComponent FindById([MarshalAs(UnmanagedType.BStr)] string Id, [Optional()] [MarshalAs(UnmanagedType.Struct)] object Raise);

        /// <summary>
        /// Both arguments are BSTRs; compare FindByNameEx, which takes the same Name but an int for
        /// Type.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32026)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Interop.SAPFEWSELib.GuiComponent FindByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);

        /// <summary>
        /// Differs from FindByName only in the declared type of Type: an int here instead of a
        /// string, so the two must not be swapped without changing the argument.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32034)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Interop.SAPFEWSELib.GuiComponent FindByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);

        /// <summary>
        /// Same argument shape as FindByName, but returns a GuiComponentCollection wrapper instead
        /// of a single component.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32035)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Interop.SAPFEWSELib.GuiComponentCollection FindAllByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);

        /// <summary>
        /// The collection counterpart of FindByNameEx, again taking Type as an int.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32036)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern Interop.SAPFEWSELib.GuiComponentCollection FindAllByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);

        /// <summary>
        /// The three context-menu selectors each take one BSTR and differ only in which member of
        /// the COM object receives it.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(34100)]
        public virtual extern void SelectContextMenuItem([MarshalAs(UnmanagedType.BStr)] string FunctionCode);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(34101)]
        public virtual extern void SelectContextMenuItemByText([MarshalAs(UnmanagedType.BStr)] string Text);

        /// <summary>
        /// PositionDesc is passed through unchanged as a BSTR; this class does no parsing of it.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(34102)]
        public virtual extern void SelectContextMenuItemByPosition([MarshalAs(UnmanagedType.BStr)] string PositionDesc);

        /// <summary>
        /// The int argument is passed as is; the signed-byte result needs an explicit comparison,
        /// like the other SByte-returning members.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(500)]
        public virtual extern System.SByte IsBookmark(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(13)]
        public virtual extern System.SByte IsBreakpointSet(int p1);

        /// <summary>
        /// The result is marshalled as an IDispatch pointer and exposed only as object, so callers
        /// must cast it or call it late-bound to use it.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(502)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetNumberedBookmarks(int p1);

        /// <summary>
        /// Returns a plain int straight from the COM object; no range check is made on this side.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(20)]
        public virtual extern int GetFirstVisibleLine();

        /// <summary>
        /// Pairs with GetFirstVisibleLine: both come back as ints from the COM object with no
        /// adjustment here.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(503)]
        public virtual extern int GetLastVisibleLine();

        /// <summary>
        /// The returned BSTR is copied by the marshaller into a new managed string, so later
        /// changes in the editor do not alter a string already received.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(27)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetSelectedText();

        /// <summary>
        /// Takes an int and returns a BSTR converted to a managed string, following the same path
        /// as GetSelectedText.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(504)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetLineText(int p1);

        /// <summary>
        /// Returns an int taken directly from the COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(505)]
        public virtual extern int GetLineCount();

        /// <summary>
        /// These two line queries take an int and return a signed byte, which must be compared
        /// explicitly before use in a condition.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(506)]
        public virtual extern System.SByte IsLineCollapsed(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(507)]
        public virtual extern System.SByte IsLineModified(int p1);

        /// <summary>
        /// Takes no argument and returns a signed byte; like the other flags it cannot be used
        /// directly as a bool.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(508)]
        public virtual extern System.SByte IsModified();

        /// <summary>
        /// The start and end queries each take one int and return an int, passed through unchanged.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(509)]
        public virtual extern int GetStructureBlockStartLine(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(510)]
        public virtual extern int GetStructureBlockEndLine(int p1);

        /// <summary>
        /// The line and column queries are separate calls, so a caller reading both makes two round
        /// trips to the COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(3)]
        public virtual extern int GetCursorLinePosition();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(4)]
        public virtual extern int GetCursorColumnPosition();

        /// <summary>
        /// The auto-complete members from here on are queries only: flags come back as signed
        /// bytes, counts and indexes as ints, texts as converted BSTRs.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(511)]
        public virtual extern System.SByte IsAutoCompleteOpen();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(512)]
        public virtual extern int GetAutoCompleteEntryCount();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(513)]
        public virtual extern int GetSelectedAutoComplete();

        /// <summary>
        /// Takes an int index-like argument and returns a BSTR converted to a managed string; the
        /// argument is not validated on this side.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(515)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetAutoCompleteEntryText(int p1);

        /// <summary>
        /// The int argument is passed unchanged; the signed-byte result needs an explicit
        /// comparison.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(516)]
        public virtual extern System.SByte IsAutoCompleteEntryBold(int p1);

        /// <summary>
        /// This and GetAutoCompleteSubIconType share one shape: one int in, one BSTR out.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(517)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetAutoCompleteIconType(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(518)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetAutoCompleteSubIconType(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(519)]
        public virtual extern System.SByte IsAutoCompleteToolTipVisible();

        /// <summary>
        /// The delay comes back as a plain int with no unit conversion in this class.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(520)]
        public virtual extern int GetAutoCompleteToolTipDelay();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(110)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetCurrentToolTipText();

        /// <summary>
        /// Takes an int and returns a converted BSTR, like the other per-entry text getters.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(111)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetAutoCompleteToolbarButtonToolTip(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(112)]
        public virtual extern System.SByte IsAutoCompleteToolbarButtonPressed(int p1);

        /// <summary>
        /// One int in, one signed byte out, matching the other line flag queries.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(114)]
        public virtual extern System.SByte IsLineComment(int p1);

        /// <summary>
        /// SetBookmarks and RemoveBookmarks each send one BSTR; the string is passed as is, with no
        /// splitting or checking here.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        public virtual extern void SetBookmarks([MarshalAs(UnmanagedType.BStr)] string p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(2)]
        public virtual extern void RemoveBookmarks([MarshalAs(UnmanagedType.BStr)] string p1);

        /// <summary>
        /// The two ints are passed in declared order; swapping them changes what the COM object
        /// receives.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(5)]
        public virtual extern void SetSelectionPosInLine(int p1, int p2);

        /// <summary>
        /// These bookmark commands take no arguments and return nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(6)]
        public virtual extern void GoNextBookMark();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(7)]
        public virtual extern void GoPreviousBookMark();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(8)]
        public virtual extern void RemoveAllBookmarks();

        /// <summary>
        /// Takes two ints in declared order and returns nothing; GoNumberedBookmark takes one.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(9)]
        public virtual extern void ToggleNumberedBookmark(int p1, int p2);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(10)]
        public virtual extern void GoNumberedBookmark(int p1);

        /// <summary>
        /// SetBreakpoint, RemoveBreakpoint and IsBreakpointSet each take one int, so they can be
        /// called with the same value to set, test and clear.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(11)]
        public virtual extern void SetBreakpoint(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(12)]
        public virtual extern void RemoveBreakpoint(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(14)]
        public virtual extern void RemoveAllBreakpoints();

        /// <summary>
        /// The word-wrap members come as get and set pairs of ints; the int values are passed
        /// through with no mapping in this class.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(15)]
        public virtual extern int GetWordWrapMode();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(16)]
        public virtual extern void SetWordWrapMode(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(17)]
        public virtual extern int GetWordWrapPosition();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(18)]
        public virtual extern void SetWordWrapPosition(int p1);

        /// <summary>
        /// Takes one int and returns nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(21)]
        public virtual extern void ScrollToLine(int p1);

        /// <summary>
        /// The cursor-moving commands that follow take no arguments and return nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(22)]
        public virtual extern void MoveCursorLineUp();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(23)]
        public virtual extern void MoveCursorLineDown();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(24)]
        public virtual extern void MoveCursorLineHome();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(25)]
        public virtual extern void MoveCursorLineEnd();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(26)]
        public virtual extern void MoveCursorDocumentEnd();

        /// <summary>
        /// SelectRange, SelectBlockRange and DeleteRange share one signature of four ints, sent in
        /// declared order; argument order must be kept when calling them.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(28)]
        public virtual extern void SelectRange(int p1, int p2, int p3, int p4);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(29)]
        public virtual extern void SelectBlockRange(int p1, int p2, int p3, int p4);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(30)]
        public virtual extern void DeleteRange(int p1, int p2, int p3, int p4);

        /// <summary>
        /// Undo takes an int and GetUndoPosition returns an int, so a value read from one can be
        /// passed to the other.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(31)]
        public virtual extern void Undo(int p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32)]
        public virtual extern int GetUndoPosition();

        /// <summary>
        /// The string is sent as a BSTR; this class does nothing with it beyond the hand-off.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(35)]
        public virtual extern void SaveToFile([MarshalAs(UnmanagedType.BStr)] string p1);

        /// <summary>
        /// Takes one int and returns nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(39)]
        public virtual extern void SetLineFeedStyle(int p1);

        /// <summary>
        /// The clipboard commands take no arguments and return nothing; ClipboardRingPaste alone
        /// takes an int.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(40)]
        public virtual extern void ClipboardCut();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(41)]
        public virtual extern void ClipboardCopy();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(42)]
        public virtual extern void ClipboardPaste();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(43)]
        public virtual extern void ClipboardRingPaste(int p1);

        /// <summary>
        /// The RTF and HTML clipboard getters each return a BSTR copied into a managed string.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(44)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetRTFClipboardContents();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(45)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetHTMLClipboardContents();

        /// <summary>
        /// One BSTR followed by two ints, sent in declared order.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(47)]
        public virtual extern void InsertText([MarshalAs(UnmanagedType.BStr)] string p1, int p2, int p3);

        /// <summary>
        /// Parameterless editing commands from here on return nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(48)]
        public virtual extern void SelectAll();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(49)]
        public virtual extern void DeleteSelection();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(50)]
        public virtual extern void DeleteBack();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(51)]
        public virtual extern void Delete();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(52)]
        public virtual extern void DeleteWord();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(53)]
        public virtual extern void DeleteWordBack();

        /// <summary>
        /// Takes one BSTR and returns nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(55)]
        public virtual extern void ReplaceSelection([MarshalAs(UnmanagedType.BStr)] string p1);

        /// <summary>
        /// Takes one int and returns nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(56)]
        public virtual extern void ToggleStructureBlock(int p1);

        /// <summary>
        /// InsertTab and UnTab take no arguments.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(57)]
        public virtual extern void InsertTab();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(58)]
        public virtual extern void UnTab();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(61)]
        public virtual extern void AutoComplete();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(62)]
        public virtual extern void AutoExpand();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(63)]
        public virtual extern void LowerCase();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(64)]
        public virtual extern void UpperCase();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(65)]
        public virtual extern void SwapCase();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(66)]
        public virtual extern void Capitalize();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(67)]
        public virtual extern void Sentencize();

        /// <summary>
        /// The option members come in seven setter and getter pairs, all using signed bytes; since
        /// C# has no implicit conversion from bool to sbyte, callers must pass an sbyte value and
        /// compare what the getter returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(68)]
        public virtual extern void SetAutoCorrect(System.SByte p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(69)]
        public virtual extern System.SByte AutoCorrectEnabled();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(70)]
        public virtual extern void SetCorrectCaps(System.SByte p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(71)]
        public virtual extern System.SByte CorrectCapsEnabled();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(72)]
        public virtual extern void SetSmartTab(System.SByte p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(73)]
        public virtual extern System.SByte SmartTabEnabled();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(74)]
        public virtual extern void SetAutoBrace(System.SByte p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(75)]
        public virtual extern System.SByte AutoBraceEnabled();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(76)]
        public virtual extern void SetAutoIndent(System.SByte p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(77)]
        public virtual extern System.SByte AutoIndentEnabled();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(78)]
        public virtual extern void SetCodeHints(System.SByte p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(79)]
        public virtual extern System.SByte CodeHintsEnabled();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(80)]
        public virtual extern void SetOverwriteMode(System.SByte p1);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(81)]
        public virtual extern System.SByte OverwriteModeEnabled();

        /// <summary>
        /// Takes and returns nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(82)]
        public virtual extern void ToggleCapsLock();

        /// <summary>
        /// The selected-line commands take no arguments and return nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(83)]
        public virtual extern void JoinSelectedLines();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(84)]
        public virtual extern void CommentSelectedLines();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(85)]
        public virtual extern void UncommentSelectedLines();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(86)]
        public virtual extern void SortSelectedLines();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(87)]
        public virtual extern void FormatSelectedLines();

        /// <summary>
        /// The single-line commands that follow likewise take no arguments.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(88)]
        public virtual extern void TransposeLine();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(89)]
        public virtual extern void DuplicateLine();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(90)]
        public virtual extern void MoveLineDown();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(91)]
        public virtual extern void MoveLineUp();

        /// <summary>
        /// The word-moving and word-selecting commands that close the class take no arguments and
        /// return nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(92)]
        public virtual extern void MoveWordRight();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(93)]
        public virtual extern void MoveWordLeft();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(94)]
        public virtual extern void SelectWordRight();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(95)]
        public virtual extern void SelectWordLeft();
    }
}

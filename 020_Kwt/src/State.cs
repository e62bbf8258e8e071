//=========================================================
// Package      : KWT
// File         : State.cs
// Class        : internal class State
// Created      : 11.01.2012
//=========================================================

using System;

namespace Kwt
{
/// <summary>
/// Tracks a status as a single Status value and moves it through edit, open, save, cancel, close
/// and complete steps. Callers load the value with InternalizeState or SetStateFromDstCurr, then
/// call transition methods. Each transition switches on the current value, may replace it, and
/// returns whether the step is defined for that value. The Is... predicates only read the value,
/// and ExternalizeState or GetDstCurrState turn it back into strings. Every public method except
/// ExternalizeState logs the value on entry and exit.
/// </summary>
internal class State
{
    /// <summary>
    /// These are the external string forms of the states, kept as constants because the switch
    /// cases need constants. The paired forms carry _C_ and _T in their text: for example
    /// UNCHANGED_OPENUNCHANGED holds "UNCHANGED_C_OPENUNCHANGED_T", and that longer text is what
    /// InternalizeState matches and ExternalizeState writes.
    /// </summary>
    private const string DUMMY        = "DUMMY";

    private const string UNCHANGED    = "UNCHANGED";

    private const string UNCHANGED_OPENUNCHANGED = "UNCHANGED_C_OPENUNCHANGED_T"; // UNCHANGED_C.OPENUNCHANGED_T

    private const string OPENUNCHANGED_UNCHANGED = "OPENUNCHANGED_C_UNCHANGED_T"; // OPENUNCHANGED_C.UNCHANGED_T

    private const string OPENUNCHANGED_OPENUNCHANGED = "OPENUNCHANGED_C_OPENUNCHANGED_T"; // OPENUNCHANGED_C.OPENUNCHANGED_T

    private const string UNCHANGED_MODIFIED = "UNCHANGED_C_MODIFIED_T"; // UNCHANGED_C.MODIFIED_T

    private const string MODIFIED_UNCHANGED = "MODIFIED_C_UNCHANGED_T"; // MODIFIED_C.UNCHANGED_T

    private const string MODIFIED     = "MODIFIED";

    private const string OPENUNCHANGED_MODIFIED = "OPENUNCHANGED_C_MODIFIED_T"; // OPENUNCHANGED_C.MODIFIED_T

    private const string UNCHANGED_OPENMODIFIED = "UNCHANGED_C_OPENMODIFIED_T"; // UNCHANGED_C.OPENMODIFIED_T

    private const string OPENMODIFIED_UNCHANGED = "OPENMODIFIED_C_UNCHANGED_T"; // OPENMODIFIED_C.UNCHANGED_T

    private const string MODIFIED_OPENUNCHANGED = "MODIFIED_C_OPENUNCHANGED_T"; // MODIFIED_C.OPENUNCHANGED_T

    private const string OPENMODIFIED_OPENMODIFIED = "OPENMODIFIED_C_OPENMODIFIED_T"; // OPENMODIFIED_C.OPENMODIFIED_T

    private const string COMPLETE     = "COMPLETE";

    private const string READONLY     = "READONLY";

    /// <summary>
    /// READONLY_OPEN is the only open form without a paired name. IsReadOnly and IsOpen both return
    /// true for it.
    /// </summary>
    private const string READONLY_OPEN = "READONLY_OPEN";
 
    // for backward compatibility only
    private const string INCOMPLETE   = "INCOMPLETE";

    /// <summary>
    /// Each Status name mirrors one constant above. DUMMY is value 0, so a newly created State
    /// holds DUMMY until a setter or transition changes it. In the paired names,
    /// ContentEditTransition opens the first part and TitleEditTransition opens the second.
    /// </summary>
    private enum Status			// enum for faster comparison
    {
        DUMMY,						// 0 : "DUMMY"
        UNCHANGED,					// 1 : "UNCHANGED"
        UNCHANGED_OPENUNCHANGED,	// 2 : "UNCHANGED_C_OPENUNCHANGED_T"
        OPENUNCHANGED_UNCHANGED,	// 3 : "OPENUNCHANGED_C_UNCHANGED_T"
        OPENUNCHANGED_OPENUNCHANGED,// 4 : "OPENUNCHANGED_C_OPENUNCHANGED_T"
        UNCHANGED_MODIFIED,			// 5 : "UNCHANGED_C_MODIFIED_T"
        MODIFIED_UNCHANGED,			// 6 : "MODIFIED_C_UNCHANGED_T"
        MODIFIED,					// 7 : "MODIFIED"
        OPENUNCHANGED_MODIFIED,		// 8 : "OPENUNCHANGED_C_MODIFIED_T"
        UNCHANGED_OPENMODIFIED,		// 9 : "UNCHANGED_C_OPENMODIFIED_T"
        OPENMODIFIED_UNCHANGED,		//10 : "OPENMODIFIED_C_UNCHANGED_T"
        MODIFIED_OPENUNCHANGED,		//11 : "MODIFIED_C_OPENUNCHANGED_T"
        OPENMODIFIED_OPENMODIFIED,	//12 : "OPENMODIFIED_C_OPENMODIFIED_T"
        COMPLETE,					//13 : "COMPLETE"
        READONLY,					//14 : "READONLY"
        READONLY_OPEN				//15 : "READONLY_OPEN"
    }

    // instance variable
    private Status state; // equivalent to internal state-descriptor myState

    // internalize state from its external string form
    public void InternalizeState(String pState)
    {
        String methName = "InternalizeState";
        LogStatBefore(methName);
        // A null input is treated like an unknown string and yields DUMMY instead of throwing.
        if(pState == null)
        {
            state = Status.DUMMY;
        }
        else
        {
            // Only the sixteen exact external forms match. The string switch compares ordinally
            // and case-sensitively, so "unchanged" or "INCOMPLETE" falls to the default and gives
            // DUMMY.
            switch(pState)
            {
            case DUMMY: state = Status.DUMMY; break;

            case UNCHANGED  : state = Status.UNCHANGED; break;

            case UNCHANGED_OPENUNCHANGED : state = Status.UNCHANGED_OPENUNCHANGED; break;

            case OPENUNCHANGED_UNCHANGED  : state = Status.OPENUNCHANGED_UNCHANGED; break;

            case OPENUNCHANGED_OPENUNCHANGED : state = Status.OPENUNCHANGED_OPENUNCHANGED; break;

            case UNCHANGED_MODIFIED : state = Status.UNCHANGED_MODIFIED; break;

            case MODIFIED_UNCHANGED  : state = Status.MODIFIED_UNCHANGED; break;

            case MODIFIED  : state = Status.MODIFIED; break;
    
            case OPENUNCHANGED_MODIFIED  : state = Status.OPENUNCHANGED_MODIFIED; break;

            case UNCHANGED_OPENMODIFIED : state = Status.UNCHANGED_OPENMODIFIED; break;

            case OPENMODIFIED_UNCHANGED  : state = Status.OPENMODIFIED_UNCHANGED; break;

            case MODIFIED_OPENUNCHANGED : state = Status.MODIFIED_OPENUNCHANGED; break;

            case OPENMODIFIED_OPENMODIFIED : state = Status.OPENMODIFIED_OPENMODIFIED; break;
    
            case COMPLETE : state = Status.COMPLETE; break;

            case READONLY : state = Status.READONLY; break;

            case READONLY_OPEN : state = Status.READONLY_OPEN; break;

            default : state = Status.DUMMY; break;
            }
        }
        LogStatAfter(methName);
    }

    // set myState from CURR status in database
    public void SetStateFromDstCurr(String pState)
    {
        String methName = "SetStateFromDstCurr";
        LogStatBefore(methName);
        if(pState == null)
        {
            state = Status.DUMMY;
        }
        else
        {
            // This accepts only UNCHANGED, MODIFIED, READONLY and DUMMY, plus INCOMPLETE. Every
            // paired form, COMPLETE and READONLY_OPEN fall to the default and become DUMMY:
            // "COMPLETE" gives COMPLETE through InternalizeState but DUMMY here.
            switch(pState)
            {
            // INCOMPLETE has no Status of its own, so it is read back as DUMMY. GetDstCurrState
            // writes INCOMPLETE for every paired state with an OPEN part, so a round trip through
            // the two methods turns such a state into DUMMY, e.g. OPENUNCHANGED_MODIFIED ->
            // "INCOMPLETE" -> DUMMY.
            case INCOMPLETE  : state = Status.DUMMY; break; // backward compatibility
            case DUMMY       : state = Status.DUMMY; break;

            case UNCHANGED   : state = Status.UNCHANGED; break;

            case MODIFIED    : state = Status.MODIFIED; break;

                case READONLY    : state = Status.READONLY; break;

            default : state = Status.DUMMY; break;
            }
        }
        LogStatAfter(methName);
    }

    // Computing (rough) state per myState for API compatibility
    public String GetDstCurrState()
    {
        String dstCurrState;
        String methName = "GetDstCurrState";
        LogStatBefore(methName);
        // Collapses the sixteen states into five strings. UNCHANGED and DUMMY map to themselves,
        // and any paired state with an OPEN part gives INCOMPLETE. UNCHANGED_MODIFIED,
        // MODIFIED_UNCHANGED, MODIFIED and COMPLETE give MODIFIED. READONLY_OPEN reports READONLY,
        // just as READONLY does.
        switch(state) {
        case Status.MODIFIED_OPENUNCHANGED : dstCurrState = INCOMPLETE; break;
        case Status.MODIFIED : dstCurrState = MODIFIED; break;
        case Status.MODIFIED_UNCHANGED : dstCurrState = MODIFIED; break;
        case Status.COMPLETE : dstCurrState = MODIFIED; break;
        case Status.DUMMY : dstCurrState = DUMMY; break;
        case Status.OPENMODIFIED_OPENMODIFIED : dstCurrState = INCOMPLETE; break;
        case Status.OPENMODIFIED_UNCHANGED : dstCurrState = INCOMPLETE; break;
        case Status.OPENUNCHANGED_MODIFIED : dstCurrState = INCOMPLETE; break;
        case Status.OPENUNCHANGED_OPENUNCHANGED : dstCurrState = INCOMPLETE; break;
        case Status.OPENUNCHANGED_UNCHANGED : dstCurrState = INCOMPLETE; break;
        case Status.READONLY : dstCurrState = READONLY; break;
        case Status.READONLY_OPEN : dstCurrState = READONLY; break;
        case Status.UNCHANGED_OPENMODIFIED : dstCurrState = INCOMPLETE; break;
        case Status.UNCHANGED_OPENUNCHANGED : dstCurrState = INCOMPLETE; break;
        case Status.UNCHANGED : dstCurrState = UNCHANGED; break;
        case Status.UNCHANGED_MODIFIED : dstCurrState = MODIFIED; break;
        default : dstCurrState = DUMMY; break;
        }
        LogStatAfter(methName);
        return dstCurrState;
    }

    // externalize state into its string form
    public String ExternalizeState()
    {
        String myState;
        // This is the exact inverse of InternalizeState for every named Status, so externalizing
        // and then internalizing restores the same value. It does no logging because LogStatBefore
        // and LogStatAfter call it, and logging here would recurse without end.
        switch(state)
        {
        case Status.MODIFIED_OPENUNCHANGED  : myState = MODIFIED_OPENUNCHANGED; break; // new substate naming
        case Status.MODIFIED                : myState = MODIFIED; break;
        case Status.MODIFIED_UNCHANGED      : myState = MODIFIED_UNCHANGED; break; // new substate naming
        case Status.COMPLETE                : myState = COMPLETE; break;
        case Status.DUMMY                   : myState = DUMMY; break;
        case Status.OPENMODIFIED_OPENMODIFIED   : myState = OPENMODIFIED_OPENMODIFIED; break;
        case Status.OPENMODIFIED_UNCHANGED      : myState = OPENMODIFIED_UNCHANGED; break;
        case Status.OPENUNCHANGED_MODIFIED      : myState = OPENUNCHANGED_MODIFIED; break;
        case Status.OPENUNCHANGED_OPENUNCHANGED : myState = OPENUNCHANGED_OPENUNCHANGED; break;
        case Status.OPENUNCHANGED_UNCHANGED     : myState = OPENUNCHANGED_UNCHANGED; break;
        case Status.READONLY                    : myState = READONLY; break;
        case Status.READONLY_OPEN               : myState = READONLY_OPEN; break;
        case Status.UNCHANGED_OPENMODIFIED      : myState = UNCHANGED_OPENMODIFIED; break;
        case Status.UNCHANGED_OPENUNCHANGED     : myState = UNCHANGED_OPENUNCHANGED; break;
        case Status.UNCHANGED                   : myState = UNCHANGED; break;
        case Status.UNCHANGED_MODIFIED          : myState = UNCHANGED_MODIFIED; break;
        default                                 : myState = DUMMY; break;
        }
        return myState;
    }

    // open transition calculating the new state and returning true if a valid transition from the current state exists
    public bool OpenTransition()
    {
        bool ret;
        String methName = "OpenTransition";
        LogStatBefore(methName);
        // Every named Status has a case here, so this returns true for all of them. DUMMY becomes
        // UNCHANGED, and each state with an OPEN part drops that marker while the part keeps its
        // own flag. States that are not open stay as they are. A pair whose parts end up equal
        // collapses to the plain state: OPENMODIFIED_OPENMODIFIED becomes MODIFIED and
        // OPENUNCHANGED_UNCHANGED becomes UNCHANGED.
        switch(state)
        {
        case Status.COMPLETE :
            ret = true;
            break;
        case Status.DUMMY :
            state = Status.UNCHANGED;
            ret = true;
            break;
        case Status.MODIFIED :
            ret = true;
            break;
        case Status.MODIFIED_OPENUNCHANGED :
            state = Status.MODIFIED_UNCHANGED;
            ret = true;
            break;
        case Status.MODIFIED_UNCHANGED :
            ret = true;
            break;
        case Status.OPENMODIFIED_OPENMODIFIED :
            state = Status.MODIFIED;
            ret = true;
            break;
        case Status.OPENMODIFIED_UNCHANGED :
            state = Status.MODIFIED_UNCHANGED;
            ret = true;
            break;
        // The state ends as UNCHANGED_MODIFIED, the same result CloseTransition and
        // CancelTransition give from here.
        case Status.OPENUNCHANGED_MODIFIED :
            state = Status.MODIFIED;
            state = Status.UNCHANGED_MODIFIED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_OPENUNCHANGED :
            state = Status.MODIFIED;
            state = Status.UNCHANGED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_UNCHANGED :
            state = Status.MODIFIED_UNCHANGED;
            state = Status.UNCHANGED;
            ret = true;
            break;
        case Status.READONLY :
            ret = true;
            break;
        case Status.READONLY_OPEN :
            state = Status.READONLY;
            ret = true;
            break;
        case Status.UNCHANGED :
            ret = true;
            break;
        case Status.UNCHANGED_MODIFIED :
            ret = true;
            break;
        case Status.UNCHANGED_OPENMODIFIED :
            state = Status.UNCHANGED_MODIFIED;
            ret = true;
            break;
        case Status.UNCHANGED_OPENUNCHANGED :
            state = Status.UNCHANGED;
            ret = true;
            break;
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName, ret);
        return ret;
    }
  
    // close transition calculating the new state and returning
    // true if a valid transition from the current state exists
    public bool CloseTransition()
    {
        bool ret = false;
        String methName = "CloseTransition";
        LogStatBefore(methName);
        // This maps the states with an OPEN part, and READONLY_OPEN, exactly as OpenTransition
        // does. Every other state, including DUMMY, COMPLETE and READONLY, keeps its value and
        // reports false.
        switch(state)
        {
        case Status.OPENMODIFIED_UNCHANGED :
            state = Status.MODIFIED_UNCHANGED;
            ret = true;
            break;
        case Status.MODIFIED_OPENUNCHANGED :
            state = Status.MODIFIED_UNCHANGED;
            ret = true;
            break;
        case Status.OPENMODIFIED_OPENMODIFIED :
            state = Status.MODIFIED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_MODIFIED :
            state = Status.UNCHANGED_MODIFIED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_OPENUNCHANGED :
            state = Status.UNCHANGED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_UNCHANGED :
            state = Status.UNCHANGED;
            ret = true;
            break;
        case Status.READONLY_OPEN :
            state = Status.READONLY;
            ret = true;
            break;
        case Status.UNCHANGED_OPENMODIFIED :
            state = Status.UNCHANGED_MODIFIED;
            ret = true;
            break;
        case Status.UNCHANGED_OPENUNCHANGED :
            state = Status.UNCHANGED;
            ret = true;
            break;
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName, ret);
        return ret;
    }

    // save transition calculating the new state and returning
    // true if a valid transition from the current state exists
    public bool SaveTransition()
    {
        bool ret;
        String methName = "SaveTransition";
        LogStatBefore(methName);
        // Saving turns each OPEN part into MODIFIED whatever flag it had, and a pair whose parts
        // both end MODIFIED collapses to MODIFIED. For example, OPENUNCHANGED_UNCHANGED becomes
        // MODIFIED_UNCHANGED and UNCHANGED_OPENUNCHANGED becomes UNCHANGED_MODIFIED. DUMMY becomes
        // UNCHANGED, and MODIFIED is accepted as it is.
        switch(state)
        {
        case Status.DUMMY :
            state = Status.UNCHANGED;
            ret = true;
            break;
        case Status.MODIFIED :
            ret = true;
            break;
        case Status.MODIFIED_OPENUNCHANGED :
            state = Status.MODIFIED;
            ret = true;
            break;
        case Status.OPENMODIFIED_OPENMODIFIED :
            state = Status.MODIFIED;
            ret = true;
            break;
        case Status.OPENMODIFIED_UNCHANGED :
            state = Status.MODIFIED_UNCHANGED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_MODIFIED :
            state = Status.MODIFIED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_OPENUNCHANGED :
            state = Status.MODIFIED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_UNCHANGED :
            state = Status.MODIFIED_UNCHANGED;
            ret = true;
            break;
        case Status.UNCHANGED_OPENMODIFIED :
            state = Status.UNCHANGED_MODIFIED;
            ret = true;
            break;
        case Status.UNCHANGED_OPENUNCHANGED :
            state = Status.UNCHANGED_MODIFIED;
            ret = true;
            break;
        // UNCHANGED, UNCHANGED_MODIFIED, MODIFIED_UNCHANGED, COMPLETE, READONLY and READONLY_OPEN
        // keep their value and report false.
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName, ret);
        return ret;
    }

    // unchanged transition calculating the new state and returning
    // true if a valid transition from the current state exists
    public bool UnchangedTransition()
    {
        bool ret;
        String methName = "UnchangedTransition";
        LogStatBefore(methName);
        // Only the five closed, writable states are reset to UNCHANGED. READONLY is accepted
        // without change, while DUMMY and every state with an OPEN part, READONLY_OPEN included,
        // return false.
        switch(state)
        {
            case Status.UNCHANGED :
            case Status.UNCHANGED_MODIFIED :
            case Status.MODIFIED_UNCHANGED :
            case Status.MODIFIED :
            case Status.COMPLETE :
                state = Status.UNCHANGED;
                ret = true;
                break;
            case Status.READONLY :
                ret = true;
                break;
            default :
                ret = false;
                break;
        }
        LogStatAfter(methName, ret);
        return ret;
    }

    // cancel transition calculating the new state and returning
    // true if a valid transition from the current state exists
    public bool CancelTransition()
    {
        bool ret = false;
        String methName = "CancelTransition";
        LogStatBefore(methName);
        // This is the same mapping as CloseTransition, plus MODIFIED accepted as it is. Unlike
        // SaveTransition, each OPEN part goes back to its own flag: OPENUNCHANGED_UNCHANGED
        // returns to UNCHANGED here but becomes MODIFIED_UNCHANGED on save.
        switch(state)
        {
        case Status.MODIFIED :
            ret = true;
            break;
        case Status.MODIFIED_OPENUNCHANGED :
            state = Status.MODIFIED_UNCHANGED;
            ret = true;
            break;
        case Status.OPENMODIFIED_OPENMODIFIED :
            state = Status.MODIFIED;
            ret = true;
            break;
        case Status.OPENMODIFIED_UNCHANGED :
            state = Status.MODIFIED_UNCHANGED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_MODIFIED :
            state = Status.UNCHANGED_MODIFIED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_OPENUNCHANGED :
            state = Status.UNCHANGED;
            ret = true;
            break;
        case Status.OPENUNCHANGED_UNCHANGED :
            state = Status.UNCHANGED;
            ret = true;
            break;
        case Status.READONLY_OPEN :
            state = Status.READONLY;
            ret = true;
            break;
        case Status.UNCHANGED_OPENMODIFIED :
            state = Status.UNCHANGED_MODIFIED;
            ret = true;
            break;
        case Status.UNCHANGED_OPENUNCHANGED :
            state = Status.UNCHANGED;
            ret = true;
            break;
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName, ret);
        return ret;
    }

    // content edit transition calculating the new state and returning
    // true if a valid transition from the current state exists
    public bool ContentEditTransition()
    {
        // ret starts false because the switch has no default. DUMMY, READONLY, READONLY_OPEN and
        // the states with an OPEN part keep their value and report false.
        bool ret = false;
        String methName = "ContentEditTransition";
        LogStatBefore(methName);
        // Opens the first part of the pair and keeps both flags: UNCHANGED becomes
        // OPENUNCHANGED_UNCHANGED, and UNCHANGED_MODIFIED becomes OPENUNCHANGED_MODIFIED. MODIFIED
        // stays MODIFIED, so IsOpen remains false after this step.
        switch(state)
        {
        case Status.MODIFIED :
            ret = true;
            break;
        case Status.MODIFIED_UNCHANGED :
            state = Status.OPENMODIFIED_UNCHANGED;
            ret = true;
            break;
        case Status.UNCHANGED :
            state = Status.OPENUNCHANGED_UNCHANGED;
            ret = true;
            break;
        case Status.UNCHANGED_MODIFIED :
            state = Status.OPENUNCHANGED_MODIFIED;
            ret = true;
            break;
        // COMPLETE opens both parts as modified. A later open, close, cancel or save then yields
        // MODIFIED, so an edited COMPLETE state never returns to COMPLETE by itself.
        case Status.COMPLETE :
            state = Status.OPENMODIFIED_OPENMODIFIED;
            ret = true;
            break;
        }
        LogStatAfter(methName, ret);
        return ret;
    }

    // title edit transition calculating the new state and returning
    // true if a valid transition from the current state exists
    public bool TitleEditTransition()
    {
        // ret starts false because the switch has no default, so unlisted states stay as they are
        // and report failure.
        bool ret = false;
        String methName = "TitleEditTransition";
        LogStatBefore(methName);
        // Mirrors ContentEditTransition for the second part: MODIFIED_UNCHANGED becomes
        // MODIFIED_OPENUNCHANGED and UNCHANGED becomes UNCHANGED_OPENUNCHANGED.
        switch(state)
        {
        case Status.MODIFIED :
            ret = true;
            break;
        case Status.MODIFIED_UNCHANGED :
            state = Status.MODIFIED_OPENUNCHANGED;
            ret = true;
            break;
        case Status.UNCHANGED :
            state = Status.UNCHANGED_OPENUNCHANGED;
            ret = true;
            break;
        case Status.UNCHANGED_MODIFIED :
            state = Status.UNCHANGED_OPENMODIFIED;
            ret = true;
            break;
        case Status.COMPLETE :
            state = Status.OPENMODIFIED_OPENMODIFIED;
            ret = true;
            break;
        }
        LogStatAfter(methName, ret);
        return ret;
    }

    // complete transition calculating the new state and returning
    // true if a valid transition from the current state exists
    public bool CompleteTransition()
    {
        bool ret;
        String methName = "CompleteTransition";
        LogStatBefore(methName);
        // Each closed, writable state is promoted to COMPLETE. COMPLETE and READONLY already count
        // as completed for IsCompleted, so they are accepted unchanged. DUMMY, READONLY_OPEN and
        // the states with an OPEN part return false.
        switch(state)
        {
        case Status.MODIFIED :
        case Status.UNCHANGED :
        case Status.UNCHANGED_MODIFIED :
        case Status.MODIFIED_UNCHANGED :
            state = Status.COMPLETE;
            ret = true;
            break;
        case Status.COMPLETE :
        case Status.READONLY :
            ret = true;
            break;
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName, ret);
        return ret;
    }

    // changed transition calculating the new state and returning
    // true if a valid transition from the current state exists
    public bool ChangedTransition()
    {
        bool ret;
        String methName = "ChangedTransition";
        LogStatBefore(methName);
        // Accepts the same states as UnchangedTransition, but the target is MODIFIED, e.g.
        // COMPLETE becomes MODIFIED. READONLY is accepted and stays read-only.
        switch(state)
        {
            case Status.UNCHANGED :
            case Status.UNCHANGED_MODIFIED :
            case Status.MODIFIED_UNCHANGED :
            case Status.MODIFIED :
            case Status.COMPLETE :
                state = Status.MODIFIED;
                ret = true;
                break;
            case Status.READONLY :
                ret = true;
                break;
            default :
                ret = false;
                break;
        }
        LogStatAfter(methName, ret);
        return ret;
    }

    // returns true if source-file is read-only
    public bool IsReadOnly()
    {
        bool ret;
        String methName = "IsReadOnly";
        LogStatBefore(methName);
        // Once the value is READONLY, no transition method moves it anywhere else; only
        // InternalizeState or SetStateFromDstCurr can. READONLY_OPEN leaves only toward READONLY,
        // through OpenTransition, CloseTransition or CancelTransition.
        switch(state) 
        {
        case Status.READONLY :
        case Status.READONLY_OPEN :
            ret = true;
            break;
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName);
        return ret;
    }

    // returns true if source-file is open
    public bool IsOpen()
    {
        bool ret;
        String methName = "IsOpen";
        LogStatBefore(methName);
        // READONLY_OPEN counts as open here, while IsReadOnly also reports it as read-only.
        switch(state)
        {
        case Status.UNCHANGED_OPENUNCHANGED :
        case Status.OPENUNCHANGED_UNCHANGED :
        case Status.OPENUNCHANGED_OPENUNCHANGED :
        case Status.OPENUNCHANGED_MODIFIED :
        case Status.OPENMODIFIED_UNCHANGED :
        case Status.MODIFIED_OPENUNCHANGED :
        case Status.OPENMODIFIED_OPENMODIFIED :
        case Status.READONLY_OPEN :
            ret = true;
            break;
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName);
        return ret;
    }

    // returns true if source-file is changed
    public bool IsChanged()
    {
        bool ret;
        String methName = "IsChanged";
        LogStatBefore(methName);
        // IsChanged and IsUnchanged split the sixteen states with no overlap, so for any named
        // state exactly one of them is true. COMPLETE counts as changed, while READONLY counts as
        // unchanged.
        switch(state)
        {
        case Status.UNCHANGED_MODIFIED :
        case Status.OPENUNCHANGED_MODIFIED :
        case Status.UNCHANGED_OPENMODIFIED :
        case Status.OPENMODIFIED_UNCHANGED :
        case Status.MODIFIED_OPENUNCHANGED :
        case Status.MODIFIED_UNCHANGED :
        case Status.MODIFIED :
        case Status.COMPLETE :
        case Status.OPENMODIFIED_OPENMODIFIED :
            ret = true;
            break;
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName);
        return ret;
    }

    // returns true if source-file is completed
    public bool IsCompleted()
    {
        bool ret;
        String methName = "IsCompleted";
        LogStatBefore(methName);
        // READONLY counts as completed too, which matches CompleteTransition accepting it.
        // READONLY_OPEN does not count as completed.
        switch(state)
        {
        case Status.COMPLETE :
        case Status.READONLY :
            ret = true;
            break;
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName);
        return ret;
    }

    // returns true if file of source-file is unchanged
    public bool IsUnchanged()
    {
        bool ret;
        String methName = "IsUnchanged";
        LogStatBefore(methName);
        // DUMMY counts as unchanged, as do the open states whose parts are all UNCHANGED.
        switch(state)
        {
        case Status.DUMMY :
        case Status.UNCHANGED :
        case Status.UNCHANGED_OPENUNCHANGED :
        case Status.OPENUNCHANGED_UNCHANGED :
        case Status.OPENUNCHANGED_OPENUNCHANGED :
        case Status.READONLY :
        case Status.READONLY_OPEN :
            ret = true;
            break;
        default :
            ret = false;
            break;
        }
        LogStatAfter(methName);
        return ret;
    }

    // logging state before change
    private void LogStatBefore(String methName)
    {
        // Writes an entry marker, then the enum name followed by its external string, e.g.
        // "UNCHANGED_OPENUNCHANGED UNCHANGED_C_OPENUNCHANGED_T", so both forms can be compared in
        // the trace.
        trace.Path(methName, "->");
        trace.Debug(methName, "myState ->: '" + state + " " + ExternalizeState() + "'");
    }

    // logging state after change
    private void LogStatAfter(String methName)
    {
        // Each caller invokes this after its switch, so the trace shows the value the method
        // leaves behind. The exit marker comes last so it pairs with the entry marker from
        // LogStatBefore.
        trace.Debug(methName, "myState <-: '" + state + " " + ExternalizeState() + "'");
        trace.Path(methName, "<-");
    }

    // logging state after change (with transition add on)
    private void LogStatAfter(String methName, bool ret)
    {
        // The goto line appears only for accepted transitions, so a rejected one logs just the
        // state it left unchanged.
        if(ret)
        {
            trace.Debug(methName, methName + ": goto " + state);
        }
        LogStatAfter(methName);
    }

    // trace object
    private KwtTrace trace = KwtTrace.GetInstance("State");

} // end of class State
} // end of namespace Kwt

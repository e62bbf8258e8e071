/*
 * Declares the find-in-page contract a browser control exposes. A caller starts or continues a
 * search with Find, passing the text, the match options, a forward flag and a findNext flag, and
 * ends it with StopFinding. The control reports results through the two events, whose argument
 * types are declared below. SearchFeatures lists what a control can offer and MatchOptions what a
 * search can request.
 */
namespace dramevel.nw.nwbc.browser.search
{
    using System;
    using System.Collections.Generic;

    /// <summary>A browser control's find-in-page, as the shell's search bar drives it.</summary>
    public interface ISearchUiHandler
    {
        bool DisplaySearchBar { get; }
        List<SearchFeatures> SearchFeatures { get; }
        void Find(string searchText, List<MatchOptions> matchOptions, bool forward, bool findNext);
        void StopFinding();
        event EventHandler<ISearchMatchCountEventArgs> MatchCountChanged;
        event EventHandler<ISearchSelectionChangedEventArgs> SelectionChanged;
    }
}

namespace dramevel.nw.nwbc.browser
{
    using System;
    using System.Runtime.InteropServices;
    using System.Windows;

    /// <summary>What a control's find-in-page offers; the search bar shows the matching buttons.</summary>
    public enum SearchFeatures
    {
        Find,
        FindNext,
        CancelSearch,
        ResultCount,
        CaseSensitivity,
        CurrentMatchOfTotal,
        MATCH_CASE,
        MATCH_WHOLE_WORD,
        HIGHLIGHT_ALL
    }

    public enum MatchOptions
    {
        CaseSensitive,
        MATCH_CASE,
        MATCH_WHOLE_WORD,
        HIGHLIGHT_ALL
    }

    /// <summary>
    /// ComVisible(true) exposes these argument interfaces to COM, so a COM client can read an
    /// event's values through them.
    /// </summary>
    [ComVisible(true)]
    public interface ISearchMatchCountEventArgs
    {
        int MatchCount { get; }
    }

    [ComVisible(true)]
    public interface ISearchSelectionChangedEventArgs
    {
        int CurrentMatch { get; }
        Rect SelectionRect { get; }
    }

    /// <summary>
    /// Immutable: the count is fixed in the constructor and has no setter, so one instance can go
    /// to several handlers.
    /// </summary>
    public class SearchMatchCountEventArgs : EventArgs, ISearchMatchCountEventArgs
    {
        public SearchMatchCountEventArgs(int matchCount)
        {
            MatchCount = matchCount;
        }

        public int MatchCount { get; }
    }

    public class SearchSelectionChangedEventArgs : EventArgs, ISearchSelectionChangedEventArgs
    {
        /// <summary>
        /// Both values are fixed here; SelectionRect is a WPF Rect struct, so each reader gets its
        /// own copy.
        /// </summary>
        public SearchSelectionChangedEventArgs(int currentMatch, Rect selectionRect)
        {
            CurrentMatch = currentMatch;
            SelectionRect = selectionRect;
        }

        public int CurrentMatch { get; }
        public Rect SelectionRect { get; }
    }
}

namespace dramevel.nw.nwbc.util.cookiestore
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// A logon runs as a transaction on the program's cookie store: the cookies it sets stay when it succeeds
    /// (commit) and are taken back when it is cancelled or fails (discard).
    /// </summary>
    public partial class CookieHandler
    {
        private List<ICookieData> _transactionStart;

        public bool IsTransactionOpen => _transactionStart != null;

        public void OpenTransaction()
        {
            _transactionStart = _internalStore.Snapshot();
        }

        public void CommitTransaction()
        {
            _transactionStart = null;
        }

        public void DiscardTransaction()
        {
            if (_transactionStart != null)
            {
                _internalStore.Restore(_transactionStart);
                _transactionStart = null;
            }
        }
    }

    public partial class CookieStore
    {
        internal List<ICookieData> Snapshot()
        {
            lock (_cookies)
            {
                return new List<ICookieData>(_cookies);
            }
        }

        internal void Restore(List<ICookieData> cookies)
        {
            lock (_cookies)
            {
                _cookies.Clear();
                _cookies.AddRange(cookies.Cast<CookieData>());
            }
            Changed?.Invoke(this, EventArgs.Empty);
        }
    }
}

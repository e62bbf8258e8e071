/*
 * Keeps one shared singleton that maps each browser instance id that opened popups to the ids of
 * those popups. AddPopup registers an opener and its new popup. MarkOwnerForDisposing flags an
 * opener whose own window closed while its popups remain. CleanUp runs for a closing id, which may
 * be an opener or a popup. Once an opener's list is empty, CleanUp drops its entry and, only if
 * the opener is flagged, disposes its browser control.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    public class PopupHandler
    {
        private static PopupHandler _instance;

        public static PopupHandler Instance {
            // Created on first read, so every later caller gets the same instance and shares its
            // owner dictionary.
            get { return _instance ?? (_instance = new PopupHandler()); }
        }


        // stores the popups per owners in a dictionary, so we can access the owners faster
        readonly Dictionary<int, PopupOwner> _popupOwners = new Dictionary<int, PopupOwner>();

        
        public bool IsPopupOwner(int id)
        {
            // An opener whose list has become empty counts as no owner, even while its entry still
            // exists.
            return _popupOwners.ContainsKey(id) && _popupOwners[id].HasPopups;
        }
        
        
        /// <summary>
        /// Example: opener 5 holds [7]. CleanUp(7) finds 5, removes 7, sees an empty list and drops
        /// entry 5, disposing its browser if it is flagged. CleanUp(5) while 7 remains leaves
        /// everything in place.
        /// </summary>
        public void CleanUp(int id)
        {
            // remove popup from list if one exists
            PopupOwner owner = GetPopupOwner(id);
            if (owner != null)
            {
                if (owner.IsPopup(id))
                {
                    owner.RemovePopup(id);
                }
                
                // if owner is set for disposing and there are no popup attached anymore than dispose owner also
                if (_popupOwners.ContainsKey(owner.InstanceNo) && !_popupOwners[owner.InstanceNo].HasPopups)
                {
                    PopupOwner inactiveOwner = _popupOwners[owner.InstanceNo];
                    if (inactiveOwner.Disposing)
                    {
                        Log<Ambits.Chrome>.Verbose("Last popup was disposed and removed from a popup owner => finally dispose also the "); 
                        CefSharp.WinForms.ChromiumWebBrowser.WriteToLog("Last children popup was disposed and removed => finally dispose the opener control", inactiveOwner.InstanceNo);
                        inactiveOwner.Browser.Dispose();
                        CefSharp.WinForms.ChromiumWebBrowser.WriteToLog("Disposed the opener instance", inactiveOwner.InstanceNo);
                    }
                    _popupOwners.Remove(owner.InstanceNo);
                }
            }
            else
            {
                // Reached when the id is neither an opener key nor listed as any opener's popup.
                CefSharp.WinForms.ChromiumWebBrowser.WriteToLog("Disposed a normal browser instance", id);
            }
        }


        /// <summary>
        /// Tries the id as an opener key first. Otherwise it scans every opener for the first one
        /// whose list contains the id, and returns null when none does.
        /// </summary>
        public PopupOwner GetPopupOwner(int id)
        {
            // look up the id first
            if (_popupOwners.ContainsKey(id))
            {
                return _popupOwners[id];
            }

            // else iterate through dictionary, use List Linq FirstOrDefault
            return _popupOwners.Values.FirstOrDefault(owner => owner.IsPopup(id)); 
        }


        public void MarkOwnerForDisposing(int id)
        {
            if (_popupOwners.ContainsKey(id))
            {
                // An id that never opened a popup is ignored, so nothing is deferred for it.
                _popupOwners[id].Disposing = true;
            }
        }


        /// <summary>
        /// Appends without PopupOwner.AddPopup's duplicate check, so an id added twice needs two
        /// removals. For a known opener, the browser stored at first registration is kept and this
        /// argument is ignored.
        /// </summary>
        public void AddPopup(int idOwner, ChromiumBrowserCtrl browser, int idNewPopup)
        {

            if (_popupOwners.ContainsKey(idOwner))
            {
                // extend the existing popup list
                _popupOwners[idOwner].Popups.Add(idNewPopup);
                CefSharp.WinForms.ChromiumWebBrowser.WriteToLog("Added new child to existing opener", idNewPopup);
            }
            else
            {
                PopupOwner owner = new PopupOwner(browser, idOwner, false);
                owner.Popups.Add(idNewPopup);
                _popupOwners.Add(idOwner, owner);

                CefSharp.WinForms.ChromiumWebBrowser.WriteToLog("Added new opener", idOwner);
                CefSharp.WinForms.ChromiumWebBrowser.WriteToLog("Added new child to new opener", idNewPopup);
            }

            Log.Verbose("Added new Popup [" + idNewPopup + "] to PopupOwner [" + idOwner + "]");
        }


    }


    public class PopupOwner
    {
        public ChromiumBrowserCtrl Browser;
        public int                 InstanceNo;
        public bool                Disposing;     // if Popup dialog was closed but popups still exist, than flag the real browser control for disposing
        

        public List<int>           Popups         = new List<int>();


        public PopupOwner(ChromiumBrowserCtrl parent, int id, bool disposing)
        {
            Browser    = parent;
            InstanceNo = id;
            Disposing  = disposing;
        }


        public bool IsPopup(int id)
        {
            return Popups.Contains(id);
        }


        public bool HasPopups
        {
            get { return Popups.Count > 0; }
        }


        /// <summary>
        /// Returns false and leaves the list unchanged when the id is already present.
        /// </summary>
        public bool AddPopup(int instance)
        {
            if (Popups.Contains(instance))
            {
                return false;
            }
            
            Popups.Add(instance);
            return true;
        }
     

        // removes the popup instance from the popup list
        public bool RemovePopup(int instance)
        {
            if (!Popups.Contains(instance))
            {
                return false;
            }

            // If the id is listed more than once, only the first occurrence is removed.
            Popups.Remove(instance);
            return true;
        }
    }
}

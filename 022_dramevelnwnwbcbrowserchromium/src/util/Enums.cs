/*
 * Holds two small enums: the direction of a zoom step, with a reset option, and the kind of
 * content a security setting applies to.
 */
using dramevel.nw.nwbc.browser.Interfaces;
using dramevel.nw.nwbc.browser.chromium.Forms;
using dramevel.nw.nwbc.browser.chromium.Handler;
using dramevel.nw.nwbc.browser.chromium.Scheme;
using CefControl.Runtime;
using CefControl.Runtime.Db;
using CefControl.Runtime.Wrappers;
using CefSharp;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.diagnostics;
using dramevel.nw.nwbc.util.trace;
using Url = dramevel.nw.nwbc.url.Url;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    public enum ZoomDirection
    {
        Up,
        Down,
        Reset
    }
    /// <summary>
    /// Only images and JavaScript are listed as content kinds a setting can target.
    /// </summary>
    public enum SecuritySettingType
    {
        Images,
        Javascript
    }
}

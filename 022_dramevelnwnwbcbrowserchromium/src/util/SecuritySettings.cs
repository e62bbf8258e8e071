using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.cookiestore;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;

using CefSharp;


namespace dramevel.nw.nwbc.browser.chromium.util
{
    public class SecuritySettingState
    {
        public SecuritySettingType Type
        {
            get;
            set;
        }

        public CefState State
        {
            get;
            set;
        }

        public String[] Whitelist
        {
            get;
            set;
        }

        public SecuritySettingState(SecuritySettingType type, CefState state)
        {
            Type = type;
            State = state;
            Whitelist = null;
        }

        public SecuritySettingState(SecuritySettingType type, CefState state, String[] whiteList)
        {
            Type = type;
            State = state;
            Whitelist = whiteList;
        }


        //=============================================================================== 
        // returns the state (enabled or disabled) of the setting and the url provided
        //   1. if setting is disabled no white list will be regarded, state is disabled
        //   2. if setting is enabled and no white list is set, the state is enabled
        //   3. if setting is enabled and url is part of white list, state is enabled, else disabled
        //=============================================================================== 
        public CefState GetStateForUrl(String url)
        {
            // if we are in a resource file (i.e. inside task or browser docu) return enabled
            if (url.StartsWith("res://") || url.StartsWith("chrome"))
            {
                return CefState.Enabled;
            }


            // if no white list is provided or setting is disable
            // we regard just the state setting
            if (State == CefState.Disabled)
            {
                return State;
            }


            // if setting is enabled but no white list is provided
            // we regard just the state setting
            if (State == CefState.Enabled && !IsWhiteList)
            {
                return State;
            }

            
            // no url provided from C#, so return the default state
            if (!url.IsSet())
            {
                return State;
            }


            // if url is provided and setting is enabled and white list is provided
            // we check if url is part of white list
            if (url.IsSet() && State == CefState.Enabled && IsWhiteList)
            {
                foreach (String item in Whitelist)
                {
                    // need to replace the standard wild card text 
                    String cleanedUrl = item.TrimStart('*', '.');

                    // now check if the host of the url given is the white list item or a sub domain of it
                    Uri uri;
                    String host = Uri.TryCreate(url, UriKind.Absolute, out uri) ? uri.Host.ToLowerInvariant() : "";
                    String cleanedItem = cleanedUrl.ToLowerInvariant();
                    if (host.IsSet() && (host.Equals(cleanedItem) || host.EndsWith("." + cleanedItem)))
                    {
                        return CefState.Enabled;
                    }
                }
            }

            return CefState.Disabled;
        }

        // returns true if a white list exists 
        public bool IsWhiteList
        {
            get
            {
                if (Whitelist == null)
                {
                    return false;
                }

                // if one white list element is set we regard it as a valid WhiteList string
                foreach (var item in Whitelist)
                {
                    if (item.IsSet())
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        // returns the state of CefState converted to boolean
        public bool ConvertStateToBool
        {
            get
            {
                return State == CefState.Enabled ? true : false;
            }
        }

        // returns the white list as one string
        public String ConvertWhitelistToString
        {
            get
            {
                if (Whitelist != null)
                {
                    return String.Join(", ", Whitelist);    
                }
                return "";
            }
        }

    }


    public class SecuritySettings
    {
        private static SecuritySettings _instance;

        public static SecuritySettings Instance
        {
            get { return _instance ?? (_instance = new SecuritySettings()); }
        }


        private readonly Dictionary<SecuritySettingType, SecuritySettingState> _listOfSettings = new Dictionary<SecuritySettingType, SecuritySettingState>();

        
        private SecuritySettings()
        {
            
        }       

        public void Init()
        {
            // security settings need to be initialized every time to reload config settings
            _listOfSettings.Clear();

            var imageSettings = new SecuritySettingState(SecuritySettingType.Images, Settings.GetConfigValue<bool>(CfgEnums.chromeIsImageLoadAllowed));
            imageSettings.Whitelist = NwbcConfiguration.Instance.GetChromiumSettingsValue<string[]>(CfgEnums.chromeWhitelistImages);
            _listOfSettings.Add(SecuritySettingType.Images, imageSettings);

            var javascriptSettings = new SecuritySettingState(SecuritySettingType.Javascript, Settings.GetConfigValue<bool>(CfgEnums.chromeIsJavascriptAllowed));
            javascriptSettings.Whitelist = NwbcConfiguration.Instance.GetChromiumSettingsValue<string[]>(CfgEnums.chromeWhitelistJavascript);
            _listOfSettings.Add(SecuritySettingType.Javascript, javascriptSettings);

            // INSTANTIATE NEW SECURITY SETTINGS HERE AND ADD THE NEW ENUM TO THE CHECKS
        }

        public void InitBrowserSettings(IBrowserSettings browserSettings)
        {
            browserSettings.ImageLoading = CefState.Enabled;
            browserSettings.Javascript   = CefState.Enabled;

            // INSTANTIATE NEW SECURITY SETTINGS HERE AND ADD THE NEW ENUM TO THE CHECKS
        }


        public Dictionary<SecuritySettingType, SecuritySettingState> ListOfSettings
        {
            get { return _listOfSettings; }
        }


        public bool CheckCurrentBrowserSettingsIfOk(IBrowserSettings browserSettings, String url)
        {
            SecuritySettingState imageSetting = _listOfSettings[SecuritySettingType.Images];
            if (!IsEqualState(SecuritySettingType.Images, browserSettings.ImageLoading, imageSetting.GetStateForUrl(url)))
            {
                return false;
            }

            SecuritySettingState javascriptSetting = _listOfSettings[SecuritySettingType.Javascript];
            if (!IsEqualState(SecuritySettingType.Javascript, browserSettings.Javascript, javascriptSetting.GetStateForUrl(url)))
            {
                return false;
            }

            // INSTANTIATE NEW SECURITY SETTINGS HERE AND ADD THE NEW ENUM TO THE CHECKS

            return true;
        }


        // sets based on the provided url for each setting a value was found
        public void ChangeBrowserSettings(IBrowserSettings browserSettings, String url)
        {
            browserSettings.ImageLoading = _listOfSettings[SecuritySettingType.Images].GetStateForUrl(url);
            browserSettings.Javascript   = _listOfSettings[SecuritySettingType.Javascript].GetStateForUrl(url);

            // INSTANTIATE NEW SECURITY SETTINGS HERE AND ADD THE NEW ENUM TO THE CHECKS
        }
        
        
        public bool IsCrossSiteNavigation(String oldUrl, String newUrl)
        {
            try
            {
                Uri oldUri, newUri;

                if (Uri.TryCreate(oldUrl, UriKind.Absolute, out oldUri) && Uri.TryCreate(newUrl, UriKind.Absolute, out newUri))
                {
                    String oldDomain = oldUri.Authority;                    
                    String newDomain = newUri.Authority;

                    bool isCrossSiteNavigation = !CookieStore.IsEqualOrSubDomain(oldDomain, newDomain);                                
                    if (isCrossSiteNavigation)
                    {                        
                        return true;                        
                    }
                }

            }
            catch (Exception ex)
            {
                Log<Ambits.Chrome>.LogException(ex, "Chromium Cross-Site Navigation Check fails");
            }

            return false;
        }

        public static bool IsSameOrigin(String mainUrl, String subframeUrl, int label = 2)
        {
            try
            {
                Uri mainUri, subUri;

                if (Uri.TryCreate(mainUrl, UriKind.Absolute, out mainUri) && Uri.TryCreate(subframeUrl, UriKind.Absolute, out subUri))
                {
                    String mainDomain = mainUri.Host.ToLowerInvariant();
                    String subDomain = subUri.Host.ToLowerInvariant();
                    
                    // if main frame and sub frame have the same url return as true
                    if (mainDomain.Equals(subDomain))
                    {
                        return true;
                    }

                    // in case of IP-addresses
                    // if both domains don't have the same IP-addresses return without check
                    // else if they are different still they should be working!
                    if (mainUri.HostNameType == UriHostNameType.Dns && subUri.HostNameType == UriHostNameType.Dns)
                    {
                        String coveredDomainMain = CookieHandler.GetCoverDomain(mainUri, label);
                        String coveredDomainSub = CookieHandler.GetCoverDomain(subUri, label);

                        if (coveredDomainMain.IsSet() && coveredDomainSub.IsSet() && CookieStore.IsEqualOrSubDomain(coveredDomainMain, coveredDomainSub))
                        {
                            return true;
                        }
                    }
                    else
                    {
                        Log.Verbose("Same origin check failed because one of the domains is of type IP address. Main Frame ["+ mainDomain +"] and sub frame [" + subDomain + "] are not identical");
                    }
                }

            }
            catch (Exception ex)
            {
                Log<Ambits.Chrome>.LogException(ex, "Chromium sub frame domain Check fails");
            }

            return false;
        }
            
        
        private bool IsEqualState(SecuritySettingType type, CefState browserState, CefState stateForUrl)
        {
            // convert the DEFAULT setting of image loading to an ENABLED
            if (type == SecuritySettingType.Images && browserState == CefState.Default)
            {
                browserState = CefState.Enabled;
            }

            // convert the DEFAULT setting of scripting to an ENABLED
            if (type == SecuritySettingType.Javascript && browserState == CefState.Default)
            {
                browserState = CefState.Enabled;
            }
            
            // add new settings that also need different default settings

            // sort out settings that have been chosen as DEFAULT
            // we are setting it already in the initial state to the right values
            return browserState == stateForUrl;
        }
    }
}

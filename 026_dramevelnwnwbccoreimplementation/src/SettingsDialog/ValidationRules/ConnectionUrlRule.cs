using System;
using System.Globalization;
using System.Windows.Controls;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
    /// <summary>
    /// Rule for the URL of a connection: it must be an absolute http(s) URL; a query gives a warning.
    /// The kind of connection the URL points to is kept in <see cref="ValidatedConnectionType"/>.
    /// </summary>
    internal class ConnectionUrlRule : ValidationRule
    {
        public NwbcConnectionTypeID ValidatedConnectionType { get; protected set; } = NwbcConnectionTypeID.NwbcConnection;

        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            string url = (value as string)?.Trim();
            ValidationInfo vInfo = new ValidationInfo();
            if (string.IsNullOrEmpty(url))
            {
                vInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_INVALID_URL_MSG)));
                return new ValidationResult(false, vInfo);
            }

            if (url.IndexOf("://", StringComparison.Ordinal) < 0)
            {
                vInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_PROTOCOL_MISSING)));
                return new ValidationResult(false, vInfo);
            }

            string protocol = GetProtocol(url);
            if (!protocol.Equals("http", StringComparison.OrdinalIgnoreCase) && !protocol.Equals("https", StringComparison.OrdinalIgnoreCase))
            {
                vInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_PROTOCOLTYPE_NOT_SUPPORTED)));
                return new ValidationResult(false, vInfo);
            }

            if (!Uri.TryCreate(url, UriKind.Absolute, out Uri uri))
            {
                vInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_INVALID_URL_MSG)));
                return new ValidationResult(false, vInfo);
            }

            ValidateConnectionType(url, vInfo);
            CheckForQuery(uri, vInfo);
            return new ValidationResult(true, vInfo);
        }

        /// <summary>Derives the connection type from the path: a portal path gives a portal (iView) connection.</summary>
        protected virtual void ValidateConnectionType(string givenUrl, ValidationInfo vInfo)
        {
            ValidatedConnectionType = GetPath(givenUrl).StartsWith("/irj", StringComparison.OrdinalIgnoreCase)
                ? NwbcConnectionTypeID.NwbcIviewConnection
                : NwbcConnectionTypeID.NwbcConnection;
        }

        /// <summary>A query in a connection URL is allowed but warned about; returns false then.</summary>
        protected virtual bool CheckForQuery(Uri uri, ValidationInfo vInfo)
        {
            if (uri.Query.Length > 1)
            {
                vInfo.Messages.Add(new Message(MessageType.Warning, Translation.Get(NwbcTextID.SH_URLQUERY_WARNING)));
                return false;
            }

            return true;
        }

        /// <summary>The scheme before "://", or "" when there is none.</summary>
        public static string GetProtocol(string url)
        {
            int i = url?.IndexOf("://", StringComparison.Ordinal) ?? -1;
            return i < 0 ? "" : url.Substring(0, i);
        }

        private static string GetAuthority(string url)
        {
            if (url == null)
            {
                return "";
            }

            int start = url.IndexOf("://", StringComparison.Ordinal);
            start = start < 0 ? 0 : start + 3;
            int end = url.IndexOfAny(new[] { '/', '?', '#' }, start);
            return end < 0 ? url.Substring(start) : url.Substring(start, end - start);
        }

        public static string GetHost(string url)
        {
            string authority = GetAuthority(url);
            int at = authority.LastIndexOf('@');
            if (at >= 0)
            {
                authority = authority.Substring(at + 1);
            }

            int colon = authority.LastIndexOf(':');
            return colon < 0 ? authority : authority.Substring(0, colon);
        }

        /// <summary>The port given in the URL, else the default port of its scheme (80 for http, 443 for https), else -1.</summary>
        public static int GetPort(string url)
        {
            string authority = GetAuthority(url);
            int colon = authority.LastIndexOf(':');
            if (colon >= 0 && int.TryParse(authority.Substring(colon + 1), out int port))
            {
                return port;
            }

            string protocol = GetProtocol(url).ToLowerInvariant();
            return protocol == "https" ? 443 : protocol == "http" ? 80 : -1;
        }

        /// <summary>The path of the URL without query and fragment; "/" when there is none.</summary>
        public static string GetPath(string url)
        {
            if (url == null)
            {
                return "";
            }

            int start = url.IndexOf("://", StringComparison.Ordinal);
            start = start < 0 ? 0 : start + 3;
            int slash = url.IndexOf('/', start);
            if (slash < 0)
            {
                return "/";
            }

            int end = url.IndexOfAny(new[] { '?', '#' }, slash);
            return end < 0 ? url.Substring(slash) : url.Substring(slash, end - slash);
        }
    }

    /// <summary>Rule for a plain URL (side panel): an absolute URL is needed.</summary>
    internal class CommonUrlRule : ValidationRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            string url = (value as string)?.Trim();
            if (string.IsNullOrEmpty(url) || !Uri.TryCreate(url, UriKind.Absolute, out Uri _))
            {
                return new ValidationResult(false, new ValidationInfo(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_INVALID_URL_MSG)), value));
            }

            return new ValidationResult(true, new ValidationInfo());
        }
    }

    /// <summary>Rule for the URL of a search provider: an absolute URL; one without a query (where the search term goes) gives a warning.</summary>
    internal class SearchUrlRule : CommonUrlRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            ValidationResult result = base.Validate(value, cultureInfo);
            if (result.IsValid && ((string)value).IndexOf('?') < 0)
            {
                ((ValidationInfo)result.ErrorContent).Messages.Add(new Message(MessageType.Warning, Translation.Get(NwbcTextID.SH_SEARCH_URL_PARAMETER_WARNING)));
            }

            return result;
        }
    }
}

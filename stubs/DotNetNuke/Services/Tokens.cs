// Stand-in for DotNetNuke.Services.Tokens (DNN host): property sources and the [object:property|format]
// token replacer; only the members the module calls.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Threading;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Services.Tokens
{
    public enum CacheLevel
    {
        notCacheable = 0,
        fullyCacheable = 10,
    }

    public enum Scope
    {
        DefaultSettings = 2,
    }

    public interface IPropertyAccess
    {
        string GetProperty(string propertyName, string format, CultureInfo formatProvider, UserInfo accessingUser, Scope accessLevel, ref bool propertyNotFound);
        CacheLevel Cacheability { get; }
    }

    public static class PropertyAccess
    {
        // format is a composite format with {0} for the value ("" or no placeholder: the value itself).
        public static string FormatString(string value, string format)
        {
            if (string.IsNullOrEmpty(format)) return value ?? "";
            if (string.IsNullOrEmpty(value)) return "";
            // With a non-empty format that has no {0}, this stub gives back the value. DNN passes
            // any non-empty format to string.Format, so there the format text itself comes back.
            return format.Contains("{0}") ? string.Format(format, value) : value;
        }

        public static string Boolean2LocalizedYesNo(bool value, CultureInfo formatProvider)
        {
            var text = Localization.Localization.GetString(value ? "Yes.Text" : "No.Text", Localization.Localization.SharedResourceFile,
                formatProvider?.Name ?? "");
            return string.IsNullOrEmpty(text) ? (value ? "Yes" : "No") : text;
        }
    }

    // Date and time tokens: [date:format] / [datetime:format].
    internal class DateTimePropertyAccess : IPropertyAccess
    {
        public CacheLevel Cacheability => CacheLevel.notCacheable;

        public string GetProperty(string propertyName, string format, CultureInfo formatProvider, UserInfo accessingUser, Scope accessLevel, ref bool propertyNotFound)
        {
            propertyNotFound = false;
            var now = DateTime.Now;
            switch (propertyName.ToLowerInvariant())
            {
                case "current": return now.ToString(string.IsNullOrEmpty(format) ? "g" : format, formatProvider);
                case "now": return now.ToString(string.IsNullOrEmpty(format) ? "g" : format, formatProvider);
                case "ticks": return now.Ticks.ToString(formatProvider);
            }
            propertyNotFound = true;
            return "";
        }
    }

    internal class PortalPropertyAccess : IPropertyAccess
    {
        private readonly PortalInfo _portal;

        public PortalPropertyAccess(PortalInfo portal) { _portal = portal; }

        public CacheLevel Cacheability => CacheLevel.fullyCacheable;

        public string GetProperty(string propertyName, string format, CultureInfo formatProvider, UserInfo accessingUser, Scope accessLevel, ref bool propertyNotFound)
        {
            propertyNotFound = false;
            switch (propertyName.ToLowerInvariant())
            {
                case "portalid": return _portal.PortalID.ToString(formatProvider);
                case "portalname": return PropertyAccess.FormatString(_portal.PortalName, format);
                case "description": return PropertyAccess.FormatString(_portal.Description, format);
                case "email": return PropertyAccess.FormatString(_portal.Email, format);
                case "footertext": return PropertyAccess.FormatString(_portal.FooterText, format);
                case "homedirectory": return PropertyAccess.FormatString(_portal.HomeDirectory, format);
                case "defaultlanguage": return PropertyAccess.FormatString(_portal.DefaultLanguage, format);
            }
            propertyNotFound = true;
            return "";
        }
    }

    // Replaces [object:property|format] tokens from the registered property sources (object names
    // without case). Tokens whose object or property is unknown stay as they are.
    public class TokenReplace
    {
        private static readonly Regex Token = new Regex(@"\[(?:(?<object>[^\]\[:]+):)?(?<property>[^\]\[\|:]+)(?:\|(?<format>[^\]\[]*))?\]", RegexOptions.Compiled);

        protected Dictionary<string, IPropertyAccess> PropertySource { get; } = new Dictionary<string, IPropertyAccess>(StringComparer.OrdinalIgnoreCase);

        private UserInfo _user;

        public Scope CurrentAccessLevel { get; set; } = Scope.DefaultSettings;
        public string Language { get; set; }
        public bool UseObjectLessExpression { get; set; }

        public UserInfo User
        {
            get { return _user; }
            set
            {
                _user = value;
                if (value == null) { PropertySource.Remove("user"); PropertySource.Remove("profile"); return; }
                PropertySource["user"] = value;
                PropertySource["profile"] = new ProfilePropertyAccess(value);
            }
        }

        public TokenReplace() : this(Scope.DefaultSettings, null, null, null) { }

        public TokenReplace(Scope accessLevel, string language, PortalInfo portal, UserInfo user)
        {
            CurrentAccessLevel = accessLevel;
            Language = string.IsNullOrEmpty(language) ? Thread.CurrentThread.CurrentCulture.Name : language;
            var date = new DateTimePropertyAccess();
            PropertySource["date"] = date;
            PropertySource["datetime"] = date;
            PropertySource["ticks"] = date;
            if (portal == null && PortalSettings.Current != null) portal = new PortalController().GetPortal(PortalSettings.Current.PortalId);
            if (portal != null) PropertySource["portal"] = new PortalPropertyAccess(portal);
            User = user ?? UserController.GetCurrentUserInfo();
        }

        public string ReplaceEnvironmentTokens(string sourceText)
        {
            return ReplaceTokens(sourceText);
        }

        protected string ReplaceTokens(string sourceText)
        {
            if (string.IsNullOrEmpty(sourceText)) return sourceText ?? "";
            return Token.Replace(sourceText, match =>
            {
                var objectName = match.Groups["object"].Success ? match.Groups["object"].Value : "";
                if (objectName == "" && !UseObjectLessExpression) return match.Value;
                var value = replacedTokenValue(objectName, match.Groups["property"].Value, match.Groups["format"].Value);
                return value ?? match.Value;
            });
        }

        // The value of one token, or Nothing when its source or property is unknown.
        protected virtual string replacedTokenValue(string strObjectName, string strPropertyName, string strFormat)
        {
            if (strObjectName == "" || !PropertySource.TryGetValue(strObjectName, out var source) || source == null) return null;
            if (strObjectName.Equals("ticks", StringComparison.OrdinalIgnoreCase)) strPropertyName = "ticks";
            var notFound = false;
            var value = source.GetProperty(strPropertyName, strFormat, CultureInfo.GetCultureInfo(Language ?? ""), _user, CurrentAccessLevel, ref notFound);
            return notFound ? null : value;
        }
    }
}

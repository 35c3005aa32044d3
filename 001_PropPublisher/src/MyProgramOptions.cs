/*
 * Builds the tool's settings from its INI file in one pass at construction, filling two holders:
 * the flags from [Main] and, from [Extended] and the numbered sections, the default user, the
 * property mappings and the user translations. Missing flags read as false and missing texts as
 * "", so later code never meets null in these fields. Each numbered list ends at its first section
 * that lacks the entry tested in its loop header.
 */
using AMS.Profile;
using System.Collections.Generic;

namespace PropPublisher
{
    /// <summary>
    /// The tool's options, read from its INI config file: [Main] EnableDialog and
    /// EnablePropertyMapping, [Extended] StandardUsername, then [Mapping1], [Mapping2], ... with
    /// KeyProperty, Mapping and NoDialogWhenKeyMatch, and [User1], [User2], ... with From and To,
    /// each list up to its first missing number.
    /// </summary>
    public class MyProgramOptions
    {
        public ToolGlobalPropertiesMain GlobalConfigMain = new ToolGlobalPropertiesMain();
        public ToolGlobalPropertiesExtended GlobalConfigExtended = new ToolGlobalPropertiesExtended();

        public MyProgramOptions(string configFile)
        {
            var profile = new Ini(configFile);
            GlobalConfigMain.EnableDialog = profile.GetValue("Main", "EnableDialog", false);
            GlobalConfigMain.EnablePropertyMapping = profile.GetValue("Main", "EnablePropertyMapping", false);
            // An absent StandardUsername becomes "", never null.
            GlobalConfigExtended.StandardUsername = profile.GetValue("Extended", "StandardUsername", "");
            // The loop tests the Mapping entry, not the section: with [Mapping1] and [Mapping3]
            // only Mapping1 is read, and a [Mapping2] without a Mapping line also ends the list
            // there.
            for (int i = 1; profile.GetValue("Mapping" + i, "Mapping") != null; i++)
            {
                GlobalConfigExtended.PropertyMappings.Add(new PropertyMapping
                {
                    KeyProperty = profile.GetValue("Mapping" + i, "KeyProperty", ""),
                    Mapping = profile.GetValue("Mapping" + i, "Mapping", ""),
                    NoDialogWhenKeyMatch = profile.GetValue("Mapping" + i, "NoDialogWhenKeyMatch", false),
                });
            }

            // Same rule on From: a [UserN] section with From but no To still counts, and its
            // ToUserName is "".
            for (int i = 1; profile.GetValue("User" + i, "From") != null; i++)
            {
                GlobalConfigExtended.User.Add(new UserTranslation { FromUserName = profile.GetValue("User" + i, "From", ""), ToUserName = profile.GetValue("User" + i, "To", "") });
            }
        }
    }

    public class ToolGlobalPropertiesMain
    {
        public bool EnableDialog;
        public bool EnablePropertyMapping;
    }

    public class ToolGlobalPropertiesExtended
    {
        /// <summary>
        /// Filled in config order, so index 0 holds [Mapping1].
        /// </summary>
        public List<PropertyMapping> PropertyMappings = new List<PropertyMapping>();
        public string StandardUsername;
        public List<UserTranslation> User = new List<UserTranslation>();
    }

    /// <summary>KeyProperty "Collection|Property|Value" is the condition, Mapping "Collection|Property:Template" the target.</summary>
    public class PropertyMapping
    {
        public string KeyProperty;
        public string Mapping;
        public bool NoDialogWhenKeyMatch;
    }

    public class UserTranslation
    {
        public string FromUserName;
        public string ToUserName;

        /// <summary>
        /// Gives, for From a and To b, the text "&lt;a&gt; with &lt;b&gt;".
        /// </summary>
        public override string ToString() => "<" + FromUserName + "> with <" + ToUserName + ">";
    }
}

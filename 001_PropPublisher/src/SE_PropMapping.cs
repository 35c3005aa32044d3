/*
 * Maps Solid Edge document properties onto other properties by configured rules and writes the
 * results back to the document. GetConfiguration must run first: it parses each configured mapping
 * into a cMapping (an optional key condition, a destination property and a template) and creates
 * the shared cPropertiesIntern cache. SetMappedProperties then clears the cache, calculates every
 * mapping in order and saves the cache entries marked as changed. All reads and writes during a
 * calculation go through the cache, so a mapping later in the list sees values set by earlier
 * ones, and aMapKeyFound records which conditions matched for UserDialogWished.
 */
using AMS.Profile;
using Microsoft.VisualBasic;
using PBU;
using PBU.SolidEdge.Basic;
using SolidEdgeFramework_VALRETIA;
using System;
using System.Collections;
using System.Collections.Generic;

namespace PropPublisher
{
    internal static class SE_PropMapping
    {
        private static MyProgramOptions GConfig;
        private static string sCurrentUser;
        /// <summary>
        /// Cache of property values read from the current document and of values waiting to be
        /// written to it. GetConfiguration creates it, and InitPropertiesIntern empties it at the
        /// start of SetMappedProperties.
        /// </summary>
        public static cPropertiesIntern PropertiesIntern;
        /// <summary>
        /// One entry per configured mapping, in configuration order; that order is also the order
        /// of calculation.
        /// </summary>
        private static cMapping[] aMappings;

        /// <summary>
        /// Parallel to aMappings: entry i is true when mapping i's condition matched in the latest
        /// CalculatePropertyMappings run.
        /// </summary>
        private static bool[] aMapKeyFound;

        /// <summary>
        /// Must be called before any other member, because it stores the options and creates
        /// PropertiesIntern and aMappings. Each KeyProperty is split on '|' into collection,
        /// property and an optional required value, and each Mapping is split on ':' into
        /// destination and template. Example: KeyProperty "Material" gives key Custom|Material with
        /// no required value, and Mapping "Title:&lt;Part&gt;-&lt;Rev&gt;" gives destination
        /// Custom|Title with template "&lt;Part&gt;-&lt;Rev&gt;".
        /// </summary>
        public static void GetConfiguration(MyProgramOptions MyConfig)
        {
            // mappingCount keeps the configured mapping count until the loop ends; afterwards it is
            // set to the number of mappings actually built, which is what the log loop uses.
            int mappingCount;
            GConfig = MyConfig;
            PropertiesIntern = new cPropertiesIntern();
            ToolGlobalPropertiesExtended globalConfigExtended = GConfig.GlobalConfigExtended;
            mappingCount = globalConfigExtended.PropertyMappings.Count;
            aMappings = new cMapping[mappingCount];

            int mapIndex = 0;
            bool setDestination;
            string[] parts;
            string[] destParts;
            while (mapIndex < mappingCount)
            {
                setDestination = true;
                parts = globalConfigExtended.PropertyMappings[mapIndex].KeyProperty.Split('|');
                // A single part is either empty, meaning the mapping has no condition, or a bare
                // property name taken from the Custom collection. NoDialogWhenKeyFound stays false
                // in both cases.
                if (parts.Length <= 1)
                {
                    if (parts[0] == "")
                    {
                        aMappings[mapIndex] = new cMapping();
                        cMapping mapping = aMappings[mapIndex];
                        mapping.sKeyColl = "";
                        mapping.sKeyProp = "";
                    }
                    else
                    {
                        aMappings[mapIndex] = new cMapping();
                        cMapping mapping = aMappings[mapIndex];
                        mapping.sKeyColl = "Custom";
                        mapping.sKeyProp = parts[0];
                    }
                }
                else if (parts.Length >= 2)
                {
                    aMappings[mapIndex] = new cMapping();
                    cMapping mapping = aMappings[mapIndex];
                    mapping.sKeyColl = parts[0];
                    mapping.sKeyProp = parts[1];
                    // With either part empty the destination is not parsed, so sDestColl,
                    // sDestProp and sMapping stay null and nPropFieldIndex stays 0.
                    if (mapping.sKeyColl == "" || mapping.sKeyProp == "")
                    {
                        setDestination = false;
                    }

                    mapping.NoDialogWhenKeyFound = globalConfigExtended.PropertyMappings[mapIndex].NoDialogWhenKeyMatch;
                }

                // A third part is the value the key property must equal; without it, any non-null
                // key value matches. Example: "Custom|Material|Steel" matches only when Material
                // is exactly "Steel".
                if (parts.Length >= 3)
                {
                    aMappings[mapIndex].sKeyValue = parts[2];
                }

                if (setDestination)
                {
                    cMapping mapping = aMappings[mapIndex];
                    // Only the text before the first ':' names the destination, and only the text
                    // between the first and second ':' becomes the template.
                    parts = GConfig.GlobalConfigExtended.PropertyMappings[mapIndex].Mapping.Split(':');
                    if (parts.Length > 1)
                    {
                        // "Coll|Prop" sets both parts, and a bare name goes to the Custom
                        // collection.
                        destParts = parts[0].Split('|');
                        if (destParts.Length > 1)
                        {
                            mapping.sDestColl = destParts[0];
                            mapping.sDestProp = destParts[1];
                        }
                        else if (destParts[0] != "")
                        {
                            mapping.sDestProp = destParts[0];
                            mapping.sDestColl = "Custom";
                        }
                        else
                        {
                            setDestination = false;
                            mapping.sDestProp = "";
                            mapping.sDestColl = "";
                        }

                        mapping.sMapping = parts[1];
                    }
                    else
                    {
                        // Without a ':' the mapping gets an empty destination and an empty
                        // template.
                        setDestination = false;
                        mapping.sDestProp = "";
                        mapping.sDestColl = "";
                        mapping.sMapping = "";
                    }

                    // nPropFieldIndex is -1 unless the dialog is enabled, in which case
                    // SE_AskProperties.SetPropDialogIndex supplies it from the destination and the
                    // mapping index.
                    mapping.nPropFieldIndex = -1;
                    if (GConfig.GlobalConfigMain.EnableDialog)
                    {
                        mapping.nPropFieldIndex = SE_AskProperties.SetPropDialogIndex(mapping.sDestColl, mapping.sDestProp, mapIndex);
                    }
                }

                mapIndex++;
            }

            if (mappingCount > 0)
            {
                if (mappingCount > mapIndex)
                {
                    // The array is shrunk only if fewer mappings were built than configured. With
                    // the loop running over every index, mapIndex ends equal to mappingCount, so
                    // this does not happen here.
                    Array.Resize(ref aMappings, mapIndex);
                }

                // aMapKeyFound is parallel to aMappings and must keep the same length. When no
                // mappings are configured, aMappings is empty and aMapKeyFound is never read.
                aMapKeyFound = new bool[aMappings.Length];
                mappingCount = mapIndex;
            }

            // Only the logging depends on this switch; the configuration above is parsed whether
            // or not mapping is enabled. Each mapping is logged as its rule, with Dialog shown as
            // the inverse of NoDialogWhenKeyFound.
            if (GConfig.GlobalConfigMain.EnablePropertyMapping)
            {
                Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: ON");
                Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "Mappings: " + mappingCount);
                for (mapIndex = 0; mapIndex < mappingCount; mapIndex++)
                {
                    cMapping mapping = aMappings[mapIndex];
                    Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "Mapping " + mapIndex + ": IF <" + mapping.sKeyColl + ">|<" + mapping.sKeyProp + "> == (" + mapping.sKeyValue + ") THEN <" + mapping.sDestColl + ">|<" + mapping.sDestProp + "> := <" + mapping.sMapping + ">,  Dialog=" + (!mapping.NoDialogWhenKeyFound).ToString());
                }

                Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "User replaces Standard name <" + globalConfigExtended.StandardUsername + ">");
                Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "Users: " + globalConfigExtended.User.Count);
                foreach (UserTranslation user in globalConfigExtended.User)
                {
                    Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "Replace " + user.ToString());
                }

                return;
            }

            Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: OFF");
        }

        /// <summary>
        /// Does nothing when mapping is disabled. Clearing the cache first means every value is
        /// read from oDocument rather than taken from an earlier call. SavePropertiesToFile then
        /// writes only the entries whose value changed.
        /// </summary>
        public static void SetMappedProperties(ref SolidEdgeDocument oDocument)
        {
            if (GConfig.GlobalConfigMain.EnablePropertyMapping)
            {
                Tool_Commons.g_Logging.IndentLog();
                Tool_Commons.g_Logging.LoggingModule = "MAP ";
                Tool_Commons.g_Logging.WriteLog(2, "Begin Set mapped properties");
                InitPropertiesIntern();
                CalculatePropertyMappings(ref oDocument);
                SavePropertiesToFile(ref oDocument);
                Tool_Commons.g_Logging.WriteLog(2, "End Set mapped properties");
                Tool_Commons.g_Logging.UnindentLog();
            }
        }

        public static void InitPropertiesIntern()
        {
            PropertiesIntern.Clear();
        }

        /// <summary>
        /// Returns false as soon as a mapping whose condition matched in the latest calculation has
        /// NoDialogWhenKeyFound set. Otherwise it returns true, including when mapping is disabled.
        /// It reads aMapKeyFound, so it reflects a document only after CalculatePropertyMappings
        /// has run for it.
        /// </summary>
        public static bool UserDialogWished()
        {
            bool result;
            if (!GConfig.GlobalConfigMain.EnablePropertyMapping)
            {
                result = true;
            }
            else
            {
                result = true;
                // aMappings is empty when the configuration holds no mappings.
                if (aMappings.Length > 0)
                {
                    for (int i = 0; i < aMappings.Length; i++)
                    {
                        if (aMapKeyFound[i] && aMappings[i].NoDialogWhenKeyFound)
                        {
                            Tool_Commons.g_Logging.WriteLog("MAP ", 4, "No Dialog, Key found: " + aMappings[i].sKeyProp);
                            result = false;
                            break;
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// When the dialog is enabled and Tool_Commons.DoDialog is set, all mappings are calculated
        /// again on the current cache before writing, so cached values changed since the first
        /// calculation flow into the templates. Only entries whose Changed flag is set are written,
        /// in sorted key order. Each value is trimmed on the way out, while the cached value stays
        /// untrimmed.
        /// </summary>
        public static void SavePropertiesToFile(ref SolidEdgeDocument oDocument)
        {
            if (GConfig.GlobalConfigMain.EnableDialog && Tool_Commons.DoDialog)
            {
                CalculatePropertyMappings(ref oDocument);
            }

            Tool_Commons.g_Logging.WriteLog("MAP ", 4, "Save changed Properties");
            foreach (cProperty property in PropertiesIntern)
            {
                if (property.Changed)
                {
                    Tool_Commons.g_Logging.WriteLog("MAP ", 4, string.Format("Set property {0} in {1} = {2}", property.PropName, property.PropCollection, property.Value));
                    SEProperties.SetDocPropertyByName(oDocument, property.PropCollection, property.PropName, property.Value.Trim());
                }
            }
        }

        /// <summary>
        /// Runs the mappings in configuration order and resets each flag before its mapping runs,
        /// so aMapKeyFound reflects only this run. Every mapping writes into the shared cache, so a
        /// later mapping reads what an earlier one produced. Example: if mapping 0 sets Custom|A to
        /// "X" and mapping 1 has template "&lt;A&gt;", mapping 1 yields "X".
        /// </summary>
        public static void CalculatePropertyMappings(ref SolidEdgeDocument oDocument)
        {
            if (!GConfig.GlobalConfigMain.EnablePropertyMapping)
            {
                return;
            }

            Tool_Commons.g_Logging.IndentLog();
            Tool_Commons.g_Logging.WriteLog("MAP ", 2, "Calculate all mappings");
            for (int mapIndex = 0; mapIndex < aMappings.Length; mapIndex++)
            {
                aMapKeyFound[mapIndex] = false;
                CalculateMapping(mapIndex, ref oDocument);
            }

            Tool_Commons.g_Logging.UnindentLog();
        }

        /// <summary>
        /// Evaluates one mapping and returns the new destination value. It returns null when the
        /// index is out of range, the condition did not match or the template could not be built. A
        /// mapping with an empty key collection and property has no condition: its key value is
        /// taken as "", which matches whenever no required value is set. The comparison with
        /// sKeyValue is an exact, case-sensitive string match.
        /// </summary>
        public static string CalculateMapping(int Mapindex, ref SolidEdgeDocument oDocument)
        {
            bool hasCondition = true;
            Tool_Commons.g_Logging.IndentLog();
            Tool_Commons.g_Logging.LoggingModule = "MAP ";
            string result = null;
            string keyPropertyValue;
            if (Mapindex >= 0 && Mapindex < aMappings.Length)
            {
                cMapping mapping = aMappings[Mapindex];
                if (mapping.sKeyColl == "" && mapping.sKeyProp == "")
                {
                    keyPropertyValue = "";
                    hasCondition = false;
                }
                else
                {
                    keyPropertyValue = PropertiesIntern.GetProperty(oDocument, mapping.sKeyColl, mapping.sKeyProp);
                }

                // A null key value means the key property has no value; the destination is still
                // registered in the else branch below.
                if (keyPropertyValue != null)
                {
                    if (mapping.sKeyValue != null)
                    {
                        if (mapping.sKeyValue == keyPropertyValue)
                        {
                            aMapKeyFound[Mapindex] = true;
                        }
                    }
                    else
                    {
                        aMapKeyFound[Mapindex] = true;
                    }

                    if (aMapKeyFound[Mapindex])
                    {
                        if (hasCondition)
                        {
                            Tool_Commons.g_Logging.WriteLog(1, string.Format("#{0}: Key found, {1} in {2}{3}", Mapindex, mapping.sKeyProp, mapping.sKeyColl, (mapping.sKeyValue != null ? "value=\"" + mapping.sKeyValue + "\"" : "")));
                        }
                        else
                        {
                            Tool_Commons.g_Logging.WriteLog(1, string.Format("#{0}: No condition", Mapindex));
                        }

                        string newValue = sGetMappedString(mapping.sMapping, oDocument);
                        Tool_Commons.g_Logging.WriteLog(3, string.Format("Do mapping : {0} ==> {1}({2})", mapping.sMapping, mapping.sDestProp, mapping.sDestColl));
                        if (newValue == null)
                        {
                            Tool_Commons.g_Logging.WriteLog(1, "Error when combining new string");
                        }
                        else
                        {
                            Tool_Commons.g_Logging.WriteLog(3, "New value: <" + newValue + ">");
                        }

                        if (newValue != null)
                        {
                            // GetTargetProperty must come first, because it adds the destination
                            // to the cache and marks it as a mapping target. SetPropertyValue
                            // ignores keys that are not in the cache.
                            PropertiesIntern.GetTargetProperty(oDocument, mapping.sDestColl, mapping.sDestProp);
                            result = newValue;
                            PropertiesIntern.SetPropertyValue(mapping.sDestColl, mapping.sDestProp, newValue);
                        }
                    }
                    else
                    {
                        // With no match, the destination's current value is written back. The
                        // Value setter ignores an equal value, so this only registers the
                        // destination in the cache and marks it as a target, leaving its value and
                        // Changed flag as they were.
                        var currentValue = PropertiesIntern.GetTargetProperty(oDocument, mapping.sDestColl, mapping.sDestProp);
                        PropertiesIntern.SetPropertyValue(mapping.sDestColl, mapping.sDestProp, currentValue);
                        Tool_Commons.g_Logging.WriteLog(2, string.Format("#{0}: Key not found: {1} in {2}{3}", Mapindex, mapping.sKeyProp, mapping.sKeyColl, (mapping.sKeyValue != null ? "value=\"" + mapping.sKeyValue + "\"" : "")));
                    }
                }
                else
                {
                    // The destination is registered in the same way when the key property has no
                    // value.
                    var currentValue = PropertiesIntern.GetTargetProperty(oDocument, mapping.sDestColl, mapping.sDestProp);
                    PropertiesIntern.SetPropertyValue(mapping.sDestColl, mapping.sDestProp, currentValue);
                    Tool_Commons.g_Logging.WriteLog(3, string.Format("#{0}: Key Property not found: {1} in {2}", Mapindex, mapping.sKeyProp, mapping.sKeyColl));
                }
            }

            Tool_Commons.g_Logging.UnindentLog();
            return result;
        }

        /// <summary>
        /// Each "&lt;Coll|Prop&gt;" or "&lt;Prop&gt;" placeholder in the template is replaced by
        /// the property value. "(STDP1)" keeps the text before the first '-' and "(STDP2)" the text
        /// after it. Example: "AB - 12" gives "AB" and "12". The result is null if any property is
        /// unreadable, or if a "(STDP1)" value has no '-'.
        /// </summary>
        private static string sGetMappedString(string sMapping, object oDocument)
        {
            string result;
            // Parallel arrays, one slot per placeholder found, with room for 11 slots. They hold
            // the raw placeholder text, its collection and property, and its split mode (0 none, 1
            // before '-', 2 after '-').
            string[] placeholders = new string[11];
            string[] collections = new string[11];
            string[] propertyNames = new string[11];
            int[] splitModes = new int[11];
            if (!string.IsNullOrEmpty(sMapping))
            {
                int count = 0;
                int position = 0;
                // sGetNamedSubString moves position past each '>' it finds and sets it to 0 when
                // no further '<' exists, which ends the loop.
                string placeholder = StringFunctions.sGetNamedSubString(ref position, sMapping, "<", ">");
                while (position > 0)
                {
                    placeholders[count] = placeholder;
                    // An empty "<>" takes a slot with a null property name and is later replaced
                    // by "".
                    if (placeholder != "")
                    {
                        string[] parts = placeholder.Split('|');
                        splitModes[count] = 0;
                        if (parts.Length >= 2)
                        {
                            collections[count] = parts[0];
                            propertyNames[count] = parts[1];
                            // The split prefix is stripped from the collection name but kept in
                            // placeholders, so the replacement still finds the full
                            // "<(STDP1)Coll|Prop>" text.
                            if (collections[count].StartsWith("(STDP1)"))
                            {
                                splitModes[count] = 1;
                                collections[count] = parts[0].Substring("(STDP1)".Length);
                            }
                            else if (collections[count].StartsWith("(STDP2)"))
                            {
                                splitModes[count] = 2;
                                collections[count] = parts[0].Substring("(STDP2)".Length);
                            }
                            count++;
                        }
                        else if (parts.Length >= 1)
                        {
                            collections[count] = "Custom";
                            propertyNames[count] = parts[0];
                            count++;
                        }
                        else
                        {
                            count = 0;
                            result = "ERROR";
                            break;
                        }
                    }
                    else
                    {
                        count++;
                    }

                    placeholder = StringFunctions.sGetNamedSubString(ref position, sMapping, "<", ">");
                }

                // Each placeholder text is replaced in turn. sReplaceNamedSubString replaces every
                // occurrence, so a duplicated placeholder is filled by its first slot and its
                // later slots find nothing left to replace.
                string mapped = sMapping;
                for (int i = 0; i < count; i++)
                {
                    string value;
                    if (propertyNames[i] == null)
                    {
                        value = "";
                    }
                    else
                    {
                        // Values come through the cache, so values set by earlier mappings are
                        // used, and a property not yet read is read from the document once.
                        value = PropertiesIntern.GetProperty(oDocument, collections[i], propertyNames[i]);
                    }

                    if (splitModes[i] == 1 && value != null)
                    {
                        // With no '-' in the value the template can't be built, and the result is
                        // null.
                        value = value.IndexOf('-') >= 0 ? value.Substring(0, value.IndexOf('-')).Trim() : null;
                    }

                    // With no '-', IndexOf returns -1 and the whole trimmed value is kept: "AB"
                    // stays "AB".
                    if (splitModes[i] == 2 && value != null)
                    {
                        value = value.Substring(value.IndexOf('-') + 1).Trim();
                    }

                    // A single unreadable value makes the whole result null. CalculateMapping logs
                    // that as an error and leaves the destination untouched.
                    if (value != null)
                    {
                        mapped = StringFunctions.sReplaceNamedSubString(mapped, placeholders[i], value, "<", ">");
                    }
                    else
                    {
                        mapped = null;
                        break;
                    }
                }

                result = mapped;
            }
            else
            {
                // An empty or null template gives "", which CalculateMapping still writes as the
                // destination value.
                result = "";
            }

            return result;
        }

        private struct tUserReplaces
        {
            public string FromUserName;

            public string ToUserName;
        }

        /// <summary>
        /// Cache of document properties keyed by the lower-cased "collection|property", so names
        /// that differ only in case share one entry. Each property is read from the document at
        /// most once per Clear, and changes are kept here until SavePropertiesToFile writes them.
        /// Enumeration yields the cProperty entries in sorted key order.
        /// </summary>
        internal class cPropertiesIntern : IEnumerable
        {
            private SortedList<string, cProperty> _PropertiesList;
            public cPropertiesIntern() => _PropertiesList = new SortedList<string, cProperty>();

            public void Clear()
            {
                _PropertiesList.Clear();
            }

            /// <summary>
            /// Updates only an entry that already exists and silently ignores an unknown key.
            /// Whether the value counts as changed is decided by cProperty.Value.
            /// </summary>
            public void SetPropertyValue(string sCollection, string sPropertyName, string sValue)
            {
                string key = cProperty.Key(sCollection, sPropertyName);
                if (_PropertiesList.ContainsKey(key))
                {
                    _PropertiesList[key].Value = sValue;
                }
            }

            /// <summary>
            /// Reads like GetProperty and then marks the entry as a mapping target. oDocument must
            /// be non-null unless the key is already cached; otherwise no entry is added and the
            /// indexer throws.
            /// </summary>
            public string GetTargetProperty(object oDocument, string sCollection, string sPropertyName)
            {
                bool isChanged = false;
                bool isMapTarget = false;
                var result = GetProperty(oDocument, sCollection, sPropertyName, ref isChanged, ref isMapTarget);
                _PropertiesList[cProperty.Key(sCollection, sPropertyName)].IsMapTarget = true;
                return result;
            }

            public string GetProperty(object oDocument, string sCollection, string sPropertyName)
            {
                bool isChanged = false;
                bool isMapTarget = false;
                return GetProperty(oDocument, sCollection, sPropertyName, ref isChanged, ref isMapTarget);
            }

            /// <summary>
            /// With a document, a cached entry is returned as it is; otherwise a new entry is added
            /// and filled from the document. A null from the document is cached too, so the
            /// property is not read again and the message box appears at most once per Clear. No
            /// message is shown for the Custom collection, in any letter case. Without a document
            /// only cached entries are returned; otherwise the result is null and the ref flags
            /// stay untouched.
            /// </summary>
            public string GetProperty(object oDocument, string sCollection, string sPropertyName, ref bool IsChanged, ref bool IsMapTarget)
            {
                string value = null;
                string key = cProperty.Key(sCollection, sPropertyName);

                if (oDocument != null)
                {
                    if (_PropertiesList.ContainsKey(key))
                    {
                        cProperty property = _PropertiesList[key];
                        value = property.Value;
                        IsChanged = property.Changed;
                        IsMapTarget = property.IsMapTarget;
                    }
                    else
                    {
                        _PropertiesList.Add(key, new cProperty(sCollection, sPropertyName));
                        cProperty property = _PropertiesList[key];
                        property.Value = SEProperties.GetDocPropertyByName(oDocument, sCollection, sPropertyName);
                        if (property.Value == null && sCollection.ToLower() != "custom")
                        {
                            Interaction.MsgBox("Fehler: Eigenschaft <" + sPropertyName + "> ist unbekannt in <" + sCollection + ">", MsgBoxStyle.OkOnly);
                        }

                        value = property.Value;
                        IsChanged = false;
                        IsMapTarget = false;
                    }
                }
                else if (_PropertiesList.ContainsKey(key))
                {
                    cProperty property = _PropertiesList[key];
                    value = property.Value;
                    IsChanged = property.Changed;
                    IsMapTarget = property.IsMapTarget;
                }

                return value;
            }

            public IEnumerator GetEnumerator() => new PropInternEnum(_PropertiesList);
        }

        /// <summary>
        /// Walks the values of the shared SortedList by index, in key order. position starts at -1,
        /// so MoveNext must be called before the first Current.
        /// </summary>
        public class PropInternEnum : IEnumerator
        {
            private int position;

            internal SortedList<string, cProperty> _PropertiesList;
            public PropInternEnum(SortedList<string, cProperty> list)
            {
                position = -1;
                _PropertiesList = list;
            }

            public bool MoveNext()
            {
                position++;
                return position < _PropertiesList.Count;
            }

            public void Reset()
            {
                position = -1;
            }

            public object Current
            {
                get
                {
                    object result;
                    try
                    {
                        result = _PropertiesList.Values[position];
                    }
                    catch (IndexOutOfRangeException)
                    {
                        throw new InvalidOperationException();
                    }

                    return result;
                }
            }
        }

        /// <summary>
        /// One cached document property: its collection, name and value, plus the Changed and
        /// IsMapTarget flags. Changed can be set only through the Value setter and is never
        /// cleared, so an entry stays changed until the cache is cleared.
        /// </summary>
        internal class cProperty
        {
            private string _PropCollection;

            private string _PropName;

            private string _Value;

            private bool _Changed;

            private bool _ValueInitialized;

            private bool _IsMapTarget;

            public cProperty()
            {
                _Changed = false;
                _IsMapTarget = false;
                _ValueInitialized = false;
            }

            public cProperty(string PropCollection, string PropertyName)
            {
                _PropCollection = PropCollection;
                _PropName = PropertyName;
                _Value = null;
                _Changed = false;
                _ValueInitialized = false;
                _IsMapTarget = false;
            }

            internal string PropCollection
            {
                get
                {
                    return _PropCollection;
                }

                set
                {
                    _PropCollection = value;
                }
            }

            internal string PropName
            {
                get
                {
                    return _PropName;
                }

                set
                {
                    _PropName = value;
                }
            }

            internal string Value
            {
                get
                {
                    return _Value;
                }

                // The first assignment only initializes: a null leaves the value null and Changed
                // stays false. After that, until Changed is set, null and equal values are ignored
                // (a null value compares as "") and a different value sets Changed. Once Changed
                // is set, any value is stored. Example: read "A", set "A" (no change), set "B"
                // (Changed), set "A" again; the value is "A", Changed stays true, and the entry is
                // still written.
                set
                {
                    if (_ValueInitialized)
                    {
                        if (_Changed)
                        {
                            _Value = value;
                        }
                        else
                        {
                            if (value != null && (_Value ?? "") != value)
                            {
                                _Changed = true;
                                _Value = value;
                            }
                        }
                    }
                    else
                    {
                        _ValueInitialized = true;
                        if (value != null)
                        {
                            _Value = value;
                        }

                        _Changed = false;
                    }
                }
            }

            /// <summary>
            /// Set true by GetTargetProperty and reported through GetProperty's ref flag.
            /// </summary>
            internal bool IsMapTarget
            {
                get
                {
                    return _IsMapTarget;
                }

                set
                {
                    _IsMapTarget = value;
                }
            }

            internal bool Changed
            {
                get
                {
                    return _Changed;
                }
            }

            /// <summary>
            /// Same key format as Key, but null when either part is null.
            /// </summary>
            internal string GetKey
            {
                get
                {
                    string result;
                    if (_PropCollection != null && _PropName != null)
                    {
                        result = _PropCollection.ToLower() + "|" + _PropName.ToLower();
                    }
                    else
                    {
                        result = null;
                    }

                    return result;
                }
            }

            /// <summary>
            /// Lower-cases both parts, so ("Custom", "Title") and ("custom", "TITLE") both give
            /// "custom|title". Both arguments must be non-null.
            /// </summary>
            internal static string Key(string PropCollection, string PropertyName)
            {
                return PropCollection.ToLower() + "|" + PropertyName.ToLower();
            }
        }

        private class cMapping
        {
            public string sKeyColl;

            public string sKeyProp;

            /// <summary>
            /// Required value of the key property; null means any non-null key value matches.
            /// </summary>
            public string sKeyValue;

            /// <summary>
            /// Read from the configuration only when the key has the "Coll|Prop" form; otherwise
            /// false.
            /// </summary>
            public bool NoDialogWhenKeyFound;

            public string sDestColl;

            public string sDestProp;

            /// <summary>
            /// -1, or the dialog index when the dialog is enabled; 0 when the destination was never
            /// parsed.
            /// </summary>
            public int nPropFieldIndex;

            /// <summary>
            /// Template whose &lt;...&gt; placeholders sGetMappedString fills with property values.
            /// </summary>
            public string sMapping;
            public cMapping()
            {
            }
        }
    }
}

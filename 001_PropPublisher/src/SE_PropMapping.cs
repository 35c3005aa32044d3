using AMS.Profile;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using PBU;
using PBU.SolidEdge.Basic;
using SolidEdgeFramework_VALRETIA;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace PropPublisher
{
    [StandardModule]
    internal sealed class SE_PropMapping
    {
        private static MyProgramOptions GConfig;
        private static string sCurrentUser;
        public static cPropertiesIntern PropertiesIntern;
        private static cMapping[] aMappings;

        private static bool[] aMapKeyFound;

        public static void GetConfiguration(MyProgramOptions MyConfig)
        {
            // num keeps the configured mapping count until the loop ends; afterwards it is set to
            // the number of mappings actually built, which is what the log loop uses.
            int num;
            SE_PropMapping.GConfig = MyConfig;
            PropertiesIntern = new cPropertiesIntern();
            ToolGlobalPropertiesExtended globalConfigExtended = GConfig.GlobalConfigExtended;
            int num3 = 1;
            int num4 = num = globalConfigExtended.PropertyMappings.Count;
            aMappings = new cMapping[num - 1 + 1];

            int num5 = num4 - 1;
            num3 = 0;
            bool flag;
            string[] array;
            string[] array2;
            while (num3 <= num5)
            {
                flag = true;
                // A key written as "Collection|Property|Value" is split on '|'. A single part
                // means a property in the Custom collection; an empty single part means the
                // mapping has no condition.
                array = globalConfigExtended.PropertyMappings[num3].KeyProperty.Split('|');
                if (array.Length <= 1)
                {
                    if (Operators.CompareString(array[0], "", false) == 0)
                    {
                        aMappings[num3] = new cMapping();
                        cMapping cMapping = aMappings[num3];
                        cMapping.sKeyColl = "";
                        cMapping.sKeyProp = "";
                    }
                    else
                    {
                        aMappings[num3] = new cMapping();
                        cMapping cMapping = aMappings[num3];
                        cMapping.sKeyColl = "Custom";
                        cMapping.sKeyProp = array[0];
                    }
                }
                else if (array.Length >= 2)
                {
                    aMappings[num3] = new cMapping();
                    cMapping cMapping = aMappings[num3];
                    cMapping.sKeyColl = array[0];
                    cMapping.sKeyProp = array[1];
                    // An empty collection or property in the two-part form disables the
                    // destination setup below, yet the mapping stays in the array with null
                    // destination fields.
                    if (Operators.CompareString(cMapping.sKeyColl, "", false) == 0 | Operators.CompareString(cMapping.sKeyProp, "", false) == 0)
                    {
                        flag = false;
                    }

                    // NoDialogWhenKeyFound is only copied for keys with an explicit collection, so
                    // single-part keys always leave the dialog enabled.
                    cMapping.NoDialogWhenKeyFound = globalConfigExtended.PropertyMappings[num3].NoDialogWhenKeyMatch;
                }

                if (array.Length >= 3)
                {
                    // The third part is the required key value. When it is absent sKeyValue stays
                    // null, and then any value the key property has counts as a match.
                    aMappings[num3].sKeyValue = array[2];
                }

                if (flag)
                {
                    cMapping cMapping = aMappings[num3];
                    // The mapping text has the form "Dest:Template". Only the first ':' split
                    // matters, so a template containing ':' is cut at that point.
                    array = GConfig.GlobalConfigExtended.PropertyMappings[num3].Mapping.Split(':');
                    if (array.Length > 1)
                    {
                        array2 = array[0].Split('|');
                        if (array2.Length > 1)
                        {
                            cMapping.sDestColl = array2[0];
                            cMapping.sDestProp = array2[1];
                        }
                        else if (Operators.CompareString(array2[0], "", false) != 0)
                        {
                            cMapping.sDestProp = array2[0];
                            cMapping.sDestColl = "Custom";
                        }
                        else
                        {
                            flag = false;
                            cMapping.sDestProp = "";
                            cMapping.sDestColl = "";
                        }

                        cMapping.sMapping = array[1];
                    }
                    else
                    {
                        flag = false;
                        cMapping.sDestProp = "";
                        cMapping.sDestColl = "";
                        cMapping.sMapping = "";
                    }

                    // -1 marks a mapping without a dialog field. It is replaced only when the
                    // dialog is enabled.
                    cMapping.nPropFieldIndex = -1;
                    if (GConfig.GlobalConfigMain.EnableDialog)
                    {
                        cMapping.nPropFieldIndex = SE_AskProperties.SetPropDialogIndex(cMapping.sDestColl, cMapping.sDestProp, num3);
                    }
                }

                num3 = checked(num3 + 1);
            }

            if (num > 0)
            {
                if (num > num3)
                {
                    // The array is shrunk only if fewer mappings were built than configured. With
                    // the loop running over every index, num3 ends equal to num, so this does not
                    // happen here.
                    aMappings = (cMapping[])Utils.CopyArray(aMappings, new cMapping[num3 - 1 + 1]);
                }

                // aMapKeyFound is parallel to aMappings and must keep the same length. When no
                // mappings are configured, aMappings is empty and aMapKeyFound is never read.
                aMapKeyFound = new bool[checked(aMappings.Length - 1 + 1)];
                num = num3;
            }

            if (GConfig.GlobalConfigMain.EnablePropertyMapping)
            {
                Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: ON");
                Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "Mappings: " + Conversions.ToString(num));
                int num6 = checked(num - 1);
                for (num3 = 0; num3 <= num6; num3 = checked(num3 + 1))
                {
                    var cMapping = aMappings[num3];
                    Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "Mapping " + Conversions.ToString(num3) + ": IF <" + cMapping.sKeyColl + ">|<" + cMapping.sKeyProp + "> == (" + cMapping.sKeyValue + ") THEN <" + cMapping.sDestColl + ">|<" + cMapping.sDestProp + "> := <" + cMapping.sMapping + ">,  Dialog=" + (!cMapping.NoDialogWhenKeyFound).ToString());
                }

                Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "User replaces Standard name <" + globalConfigExtended.StandardUsername + ">");
                Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "Users: " + Conversions.ToString(globalConfigExtended.User.Count));
                using (List<UserTranslation>.Enumerator enumerator = globalConfigExtended.User.GetEnumerator())
                {
                    UserTranslation current;
                    while (enumerator.MoveNext())
                    {
                        current = enumerator.Current;
                        Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "Replace " + current.ToString());
                    }

                    // The return skips the "OFF" log line, so that line is written only when
                    // mapping is disabled.
                    return;
                }
            }

            Tool_Commons.g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: OFF");
        }

        /// <summary>
        /// The order matters: the cache is cleared, the mappings are computed, and then only the
        /// properties whose value differs from the document are written.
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
        /// Returns false as soon as any mapping whose key matched has suppression enabled.
        /// Otherwise the dialog is shown, and it is also shown when mapping is off.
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
                    int num = checked(aMappings.Length - 1);
                    for (int i = 0; i <= num; i = checked(i + 1))
                    {
                        if (aMapKeyFound[i] & aMappings[i].NoDialogWhenKeyFound)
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

        public static void SavePropertiesToFile(ref SolidEdgeDocument oDocument)
        {
            // When the dialog ran, the mappings are computed again, so templates pick up values
            // the user entered in the meantime.
            if (GConfig.GlobalConfigMain.EnableDialog & Tool_Commons.DoDialog)
            {
                CalculatePropertyMappings(ref oDocument);
            }

            Tool_Commons.g_Logging.WriteLog("MAP ", 4, "Save changed Properties");
            foreach (object obj in PropertiesIntern)
            {
                cProperty cProperty = (cProperty)obj;
                var cProperty2 = cProperty;
                if (cProperty2.Changed)
                {
                    Tool_Commons.g_Logging.WriteLog("MAP ", 4, string.Format("Set property {0} in {1} = {2}", cProperty2.PropName, cProperty2.PropCollection, cProperty2.Value));
                    // The value is trimmed only when written to the document; the cached value
                    // keeps any surrounding spaces.
                    SEProperties.SetDocPropertyByName(oDocument, cProperty2.PropCollection, cProperty2.PropName, cProperty2.Value.Trim());
                }
            }
        }

        public static void CalculatePropertyMappings(ref SolidEdgeDocument oDocument)
        {
            if (!GConfig.GlobalConfigMain.EnablePropertyMapping)
            {
                return;
            }

            Tool_Commons.g_Logging.IndentLog();
            Tool_Commons.g_Logging.WriteLog("MAP ", 2, "Calculate all mappings");
            int num = 0;
            int num2 = checked(aMappings.Length - 1);
            for (num = 0; num <= num2; num = checked(num + 1))
            {
                // Every flag is reset before its mapping is evaluated, so a key that stops
                // matching no longer suppresses the dialog.
                aMapKeyFound[num] = false;
                CalculateMapping(num, ref oDocument);
            }

            Tool_Commons.g_Logging.UnindentLog();
        }

        /// <summary>
        /// Returns the new target value, or null when the key did not match, the index is out of
        /// range, or building the template failed.
        /// </summary>
        public static string CalculateMapping(int Mapindex, ref SolidEdgeDocument oDocument)
        {
            bool hasCondition = true;
            Tool_Commons.g_Logging.IndentLog();
            Tool_Commons.g_Logging.LoggingModule = "MAP ";
            string result = null;
            string stdProp;
            if (Mapindex >= 0 & Mapindex < aMappings.Length)
            {
                cMapping cMapping = aMappings[Mapindex];
                // With no key collection and no key property, the mapping has no condition; the
                // empty string stands in for a found key, so it always applies.
                if (Operators.CompareString(cMapping.sKeyColl, "", false) == 0 & Operators.CompareString(cMapping.sKeyProp, "", false) == 0)
                {
                    stdProp = "";
                    hasCondition = false;
                }
                else
                {
                    stdProp = PropertiesIntern.GetProperty(oDocument, cMapping.sKeyColl, cMapping.sKeyProp);
                }

                if (stdProp != null)
                {
                    if (cMapping.sKeyValue != null)
                    {
                        if (Operators.CompareString(cMapping.sKeyValue, stdProp, false) == 0)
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
                            Tool_Commons.g_Logging.WriteLog(1, string.Format("#{0}: Key found, {1} in {2}{3}", Mapindex, cMapping.sKeyProp, cMapping.sKeyColl, Interaction.IIf(cMapping.sKeyValue != null, "value=\"" + cMapping.sKeyValue + "\"", "").ToString()));
                        }
                        else
                        {
                            Tool_Commons.g_Logging.WriteLog(1, string.Format("#{0}: No condition", Mapindex));
                        }

                        string newValue = sGetMappedString(cMapping.sMapping, oDocument);
                        Tool_Commons.g_Logging.WriteLog(3, string.Format("Do mapping : {0} ==> {1}({2})", cMapping.sMapping, cMapping.sDestProp, cMapping.sDestColl));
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
                            // This call loads the target into the cache and marks it as a map
                            // target before the new value is assigned. SetPropertyValue only
                            // updates entries that already exist, so without it the write would be
                            // lost.
                            var currentValue = PropertiesIntern.GetTargetProperty(oDocument, cMapping.sDestColl, cMapping.sDestProp);
                            result = newValue;
                            PropertiesIntern.SetPropertyValue(cMapping.sDestColl, cMapping.sDestProp, newValue);
                        }
                    }
                    else
                    {
                        // Reading the current value and writing it back leaves the target
                        // unchanged, but it puts the target in the cache and marks it as a map
                        // target.
                        var currentValue = PropertiesIntern.GetTargetProperty(oDocument, cMapping.sDestColl, cMapping.sDestProp);
                        PropertiesIntern.SetPropertyValue(cMapping.sDestColl, cMapping.sDestProp, currentValue);
                        Tool_Commons.g_Logging.WriteLog(2, string.Format("#{0}: Key not found: {1} in {2}{3}", Mapindex, cMapping.sKeyProp, cMapping.sKeyColl, Interaction.IIf(cMapping.sKeyValue != null, "value=\"" + cMapping.sKeyValue + "\"", "").ToString()));
                    }
                }
                else
                {
                    var currentValue = PropertiesIntern.GetTargetProperty(oDocument, cMapping.sDestColl, cMapping.sDestProp);
                    PropertiesIntern.SetPropertyValue(cMapping.sDestColl, cMapping.sDestProp, currentValue);
                    string message = string.Format("#{0}: Key Property not found: {1} in {2}", Mapindex, cMapping.sKeyProp, cMapping.sKeyColl);
                    Tool_Commons.g_Logging.WriteLog(3, message);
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
            // At most 11 placeholders are allowed; a twelfth overflows these arrays.
            string[] array = new string[11];
            string[] array2 = new string[11];
            string[] array3 = new string[11];
            int[] array4 = new int[11];
            if (Operators.CompareString(sMapping, "", false) != 0)
            {
                int num = 0;
                int num2 = 0;
                string text = StringFunctions.sGetNamedSubString(ref num2, sMapping, "<", ">");
                while (num2 > 0)
                {
                    array[num] = text;
                    if (Operators.CompareString(text, "", false) != 0)
                    {
                        string[] array5 = text.Split('|');
                        array4[num] = 0;
                        if (array5.Length >= 2)
                        {
                            array2[num] = array5[0];
                            array3[num] = array5[1];
                            if (array2[num].StartsWith("(STDP1)"))
                            {
                                array4[num] = 1;
                                array2[num] = array5[0].Substring("(STDP1)".Length);
                            }
                            else if (array2[num].StartsWith("(STDP2)"))
                            {
                                array4[num] = 2;
                                array2[num] = array5[0].Substring("(STDP2)".Length);
                            }
                            num = checked(num + 1);
                        }
                        else if (array5.Length >= 1)
                        {
                            array2[num] = "Custom";
                            array3[num] = array5[0];
                            num = checked(num + 1);
                        }
                        else
                        {
                            num = 0;
                            result = "ERROR";
                            break;
                        }
                    }
                    else
                    {
                        // An empty placeholder "<>" takes a slot whose property name stays null;
                        // it is replaced with an empty string below.
                        num = checked(num + 1);
                    }

                    text = StringFunctions.sGetNamedSubString(ref num2, sMapping, "<", ">");
                }

                string text2 = sMapping;
                int num3 = checked(num - 1);
                for (int i = 0; i <= num3; i = checked(i + 1))
                {
                    string text3;
                    if (array3[i] == null)
                    {
                        text3 = "";
                    }
                    else
                    {
                        text3 = PropertiesIntern.GetProperty(RuntimeHelpers.GetObjectValue(oDocument), array2[i], array3[i]);
                    }

                    if (array4[i] == 1 && text3 != null)
                    {
                        // With no '-' in the value the template can't be built, and the result is
                        // null.
                        text3 = text3.IndexOf('-') >= 0 ? text3.Substring(0, text3.IndexOf('-')).Trim() : null;
                    }

                    if (array4[i] == 2 && text3 != null)
                    {
                        text3 = text3.Substring(checked(text3.IndexOf('-') + 1)).Trim();
                    }

                    if (text3 != null)
                    {
                        // Each replacement goes through the whole current text, so every
                        // placeholder with the same name is filled at once.
                        text2 = StringFunctions.sReplaceNamedSubString(text2, array[i], text3, "<", ">");
                    }
                    else
                    {
                        text2 = null;
                        break;
                    }
                }

                result = text2;
            }
            else
            {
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
        /// A cache of document properties keyed case-insensitively as "collection|name". Values
        /// read once are reused, and the changed state is tracked per property.
        /// </summary>
        internal class cPropertiesIntern : IEnumerable
        {
            private System.Collections.Generic.SortedList<string, cProperty> _PropertiesList;
            public cPropertiesIntern() => _PropertiesList = new SortedList<string, cProperty>();

            public void Clear()
            {
                foreach (object obj in _PropertiesList.Values)
                {
                    cProperty cProperty = (cProperty)obj;
                }

                _PropertiesList.Clear();
            }

            public void SetPropertyValue(string sCollection, string sPropertyName, string sValue)
            {
                string key = cProperty.Key(sCollection, sPropertyName);
                if (_PropertiesList.ContainsKey(key))
                {
                    cProperty cProperty = _PropertiesList[key];
                    cProperty.Value = sValue;
                }
            }

            public string GetTargetProperty(object oDocument, string sCollection, string sPropertyName)
            {
                bool isChanged = false;
                bool isMapTarget = false;
                var result = GetProperty(RuntimeHelpers.GetObjectValue(oDocument), sCollection, sPropertyName, ref isChanged, ref isMapTarget);
                // The indexer needs the key to exist. It does only when a document was passed, or
                // when the property was cached before.
                _PropertiesList[cProperty.Key(sCollection, sPropertyName)].IsMapTarget = true;
                return result;
            }

            public string GetProperty(object oDocument, string sCollection, string sPropertyName)
            {
                bool flag = false;
                bool flag2 = false;
                return GetProperty(RuntimeHelpers.GetObjectValue(oDocument), sCollection, sPropertyName, ref flag, ref flag2);
            }

            public string GetProperty(object oDocument, string sCollection, string sPropertyName, ref bool IsChanged, ref bool IsMapTarget)
            {
                string text = null;
                string key = cProperty.Key(sCollection, sPropertyName);

                {
                    if (oDocument != null)
                    {
                        if (_PropertiesList.ContainsKey(key))
                        {
                            cProperty cProperty = _PropertiesList[key];
                            text = cProperty.Value;
                            IsChanged = cProperty.Changed;
                            IsMapTarget = cProperty.IsMapTarget;
                        }
                        else
                        {
                            // The first read fixes the baseline value, and later assignments are
                            // compared against it to decide Changed.
                            _PropertiesList.Add(key, new cProperty(sCollection, sPropertyName));
                            cProperty cProperty = _PropertiesList[key];
                            cProperty.Value = SEProperties.GetDocPropertyByName(RuntimeHelpers.GetObjectValue(oDocument), sCollection, sPropertyName);
                            // A missing property outside the Custom collection shows a blocking
                            // message box. A missing Custom property simply stays null.
                            if (cProperty.Value == null & Operators.CompareString(sCollection.ToLower(), "custom", false) != 0)
                            {
                                Interaction.MsgBox("Fehler: Eigenschaft <" + sPropertyName + "> ist unbekannt in <" + sCollection + ">", MsgBoxStyle.OkOnly, null);
                            }

                            text = cProperty.Value;
                            IsChanged = false;
                            IsMapTarget = false;
                        }
                    }
                    else if (_PropertiesList.ContainsKey(key))
                    {
                        cProperty cProperty = _PropertiesList[key];
                        text = cProperty.Value;
                        IsChanged = cProperty.Changed;
                        IsMapTarget = cProperty.IsMapTarget;
                    }
                }

                return text;
            }

            public IEnumerator GetEnumerator() => new PropInternEnum(_PropertiesList);
        }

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
                position = checked(position + 1);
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
                    catch (IndexOutOfRangeException projectError)
                    {
                        ProjectData.SetProjectError(projectError);
                        IndexOutOfRangeException ex = projectError;
                        // Reading past the end of SortedList.Values throws
                        // ArgumentOutOfRangeException, not IndexOutOfRangeException, so this
                        // handler does not catch that case.
                        throw new InvalidOperationException();
                    }

                    return result;
                }
            }
        }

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

                // The first assignment sets the baseline and never marks a change. Later, a
                // non-null value that differs sets Changed. After that, every value is taken,
                // including null and a return to the original value.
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
                            // Null is ignored until a change has happened, so an unreadable source
                            // does not clear a target that is still unchanged.
                            if (value == null)
                            {
                            }
                            else if (Operators.CompareString(_Value, value, false) != 0)
                            {
                                _Changed = true;
                                _Value = value;
                            }
                        }
                    }
                    else
                    {
                        _ValueInitialized = true;
                        if (value == null)
                        {
                        }
                        else
                        {
                            _Value = value;
                        }

                        _Changed = false;
                    }
                }
            }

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

            internal string GetKey
            {
                get
                {
                    string result;
                    if (_PropCollection != null & _PropName != null)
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
            /// Lowercasing makes lookups case-insensitive. A null collection or name throws here,
            /// unlike GetKey.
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

            public string sKeyValue;

            public bool NoDialogWhenKeyFound;

            public string sDestColl;

            public string sDestProp;

            public int nPropFieldIndex;

            public string sMapping;
            public cMapping()
            {
            }
        }
    }
}

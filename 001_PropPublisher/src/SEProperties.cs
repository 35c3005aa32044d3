using SolidEdgeFramework_VALRETIA;
using System;
using System.Linq;

namespace PBU.SolidEdge.Basic
{
    /// <summary>Reads and writes a document's properties through its property sets.</summary>
    internal static class SEProperties
    {
        /// <summary>The property's value as text, or null when the document has no such property.</summary>
        public static string GetDocPropertyByName(object oDocument, string sCollection, string sPropertyName)
        {
            return FindProperty(oDocument, sCollection, sPropertyName)?.Value?.ToString();
        }

        /// <summary>Sets the property and saves the property sets; a missing Custom property is added.</summary>
        public static void SetDocPropertyByName(object oDocument, string sCollection, string sPropertyName, string sValue)
        {
            PropertySets propertySets = ((SolidEdgeDocument)oDocument).Properties;
            Property property = FindProperty(oDocument, sCollection, sPropertyName);
            if (property != null)
            {
                property.Value = sValue;
            }
            else if (string.Equals(sCollection, "Custom", StringComparison.OrdinalIgnoreCase))
            {
                propertySets.Item("Custom").Add(sPropertyName, sValue);
            }

            propertySets.Save();
        }

        private static Property FindProperty(object oDocument, string sCollection, string sPropertyName)
        {
            Properties properties = ((SolidEdgeDocument)oDocument).Properties.Item(sCollection);
            return properties?.Cast<Property>().FirstOrDefault(p => string.Equals(p.Name, sPropertyName, StringComparison.OrdinalIgnoreCase));
        }
    }
}
